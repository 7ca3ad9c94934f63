' Holds the tab name, ribbon bars, selection flag and worksheet control that describe one
' worksheet ribbon tab, all set together by the constructor.
Imports DevComponents.DotNetBar
Imports BrivoVik.Desktop.Definitions.Worksheet

Public Class WorksheetRibbonStructure
    Public Property TabName As String
    Public Property RibbonBarArray As RibbonBar()
    Public Property ShouldBeSelected As Boolean = False
    Public Property WorksheetControl As IWorksheetControl

    ''' <summary>
    ''' Stores each argument unchanged and checks none of them, so Nothing passes straight into the
    ''' property.
    ''' </summary>
    Public Sub New(aTabName As String, aRibbonBarArray As RibbonBar(), aShouldBeSelected As Boolean, aWorksheetControl As IWorksheetControl)
        TabName = aTabName
        RibbonBarArray = aRibbonBarArray
        ShouldBeSelected = aShouldBeSelected
        WorksheetControl = aWorksheetControl

    End Sub
End Class
