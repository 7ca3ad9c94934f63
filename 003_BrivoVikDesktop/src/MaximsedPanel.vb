''' <summary>
''' Shows one worksheet control enlarged in the right pane of a split container, with a caption
''' label and a close button. AddControl places the control, records it, sets the caption and keeps
''' the container it came from. IsMaximised reports whether a control is recorded. The close button
''' only raises ClosePanel; ContainedControl is not cleared here.
''' </summary>
Public Class MaximsedPanel

#Region "Events"

    Event ClosePanel()

#End Region 'Events

#Region "Properties"

    ''' <summary>
    ''' Holds the container passed to AddControl; nothing in this class reads it back.
    ''' </summary>
    Private _OldContainer As Control
    Public Property OldContainer() As Control
        Get
            Return _OldContainer
        End Get
        Set(ByVal value As Control)
            _OldContainer = value
        End Set
    End Property


    Private _ContainedControl As Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl
    Public Property ContainedControl() As Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl
        Get
            Return _ContainedControl
        End Get
        Set(ByVal value As Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl)
            _ContainedControl = value
        End Set
    End Property

#End Region 'Properties

#Region "Methods"

    Public Overloads Sub AddControl(aControl As Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl, aName As String, anOldContainer As Control)
        ' Adding to Panel2 detaches WorksheetControl from its current parent, as a WinForms
        ' control has one parent at a time.
        SplitContainer1.Panel2.Controls.Add(aControl.WorksheetControl)
        ContainedControl = aControl
        LabelX1.Text = aName
        OldContainer = anOldContainer
    End Sub

    ''' <summary>
    ''' Stays True after any AddControl call with a control, because nothing here resets
    ''' ContainedControl to Nothing.
    ''' </summary>
    Public Function IsMaximised() As Boolean
        Return (ContainedControl IsNot Nothing)
    End Function

#End Region 'Methods

#Region "EventHandlers"

    Private Sub btn_Close_Click(sender As Object, e As EventArgs) Handles btn_Close.Click
        RaiseEvent ClosePanel()
    End Sub

#End Region 'EventHandlers

End Class
