''' <summary>
''' One progress report of a download: the percentage done (0 to 100).
''' </summary>
Public Class ProgressInfo
    Public Property Percentage As Integer
End Class
