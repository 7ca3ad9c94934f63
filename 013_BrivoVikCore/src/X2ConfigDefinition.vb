' Plain data shapes for track timing lines: a sector names the timing line it starts and ends on,
' and a speed trap also carries the distance between its two lines.
Imports Newtonsoft.Json

Public Class SpeedTrapDefinition

    Public Property SpeedTrapName As String
    Public Property StartTimeLine As String
    Public Property EndTimeLine As String
    Public Property DistanceBetweenLines As Double

End Class

Public Class SectorDefinition

    Public Property SectorName As String
    Public Property StartTimeLine As String
    Public Property EndTimeLine As String

    ''' <summary>
    ''' A parameterless constructor sits alongside the three-argument one, so instances can be built
    ''' empty and filled through properties, as JSON deserialization or a With initializer does.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(aSectorName As String, aStartTimeLine As String, anEndTimeLine As String)
        SectorName = aSectorName
        StartTimeLine = aStartTimeLine
        EndTimeLine = anEndTimeLine
    End Sub

End Class
