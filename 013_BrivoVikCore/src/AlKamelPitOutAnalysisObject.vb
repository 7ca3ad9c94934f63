''' <summary>
''' One pit exit in the Al Kamel V2 analysis data; times are in milliseconds.
''' </summary>
Public Class AlKamelPitOutAnalysisObject
    Public Property dayTime As Long
    Public Property driver As Integer
    Public Property pitTime As Long
End Class
