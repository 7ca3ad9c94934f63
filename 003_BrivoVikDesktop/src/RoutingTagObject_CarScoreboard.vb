''' <summary>
''' Holds one CarScoreboardRouting value, Lap, PitStop or Stint, which the constructor sets.
''' </summary>
Public Class RoutingTagObject_CarScoreboard

    Public Property MyRouting As CarScoreboardRouting

    Public Sub New(aRouting As CarScoreboardRouting)
        MyRouting = aRouting
    End Sub

    Public Enum CarScoreboardRouting As Integer
        Lap = 0
        PitStop = 1
        Stint = 2
    End Enum
End Class
