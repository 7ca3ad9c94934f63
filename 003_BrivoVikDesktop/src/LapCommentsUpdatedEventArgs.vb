''' <summary>
''' Event data carrying a lap's ID and that lap's updated comment text.
''' </summary>
Public Class LapCommentsUpdatedEventArgs
    Inherits EventArgs
    Public Property LapID As Guid
    Public Property Comments As String

    Public Sub New(aLapID As Guid, aComments As String)
        LapID = aLapID
        Comments = aComments
    End Sub
End Class
