''' <summary>
''' Describes one entry of a report profile: its name, page orientation, display position and
''' whether it is included. That last flag starts True whichever constructor runs.
''' </summary>
Public Class ReportProfileItem
    Public Property ItemName As String
    Public Property Orientation As ReportingGlobals.PageOrientation
    Public Property DisplayIndex As Integer
    Public Property IncludeInReport As Boolean = True
    Public Sub New()

    End Sub
    Public Sub New(aDisplayIndex As Integer)
        DisplayIndex = aDisplayIndex
    End Sub

    Public Sub New(ByVal aName As String, ByVal anOrientation As ReportingGlobals.PageOrientation)
        ItemName = aName
        Orientation = anOrientation
    End Sub
End Class
