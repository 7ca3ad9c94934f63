''' <summary>
''' Holds a reference to one worksheet control, set by the constructor and replaceable through
''' WorksheetControl; the class has no other state or behaviour.
''' </summary>
Public Class RibbonTabItemTag

#Region "Properties"

    Private _WorksheetControl As BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl
    Public Property WorksheetControl() As BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl
        Get
            Return _WorksheetControl
        End Get
        Set(ByVal value As BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl)
            _WorksheetControl = value
        End Set
    End Property

#End Region 'Properties

#Region "Constructors"

    ''' <summary>
    ''' The argument is stored as given, so passing Nothing leaves WorksheetControl empty.
    ''' </summary>
    Public Sub New(aWorksheetControl As BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl)
        WorksheetControl = aWorksheetControl
    End Sub

#End Region 'Constructors

End Class
