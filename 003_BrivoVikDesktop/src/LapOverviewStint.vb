' Groups laps by ID for one stint and keeps their lowest valid lap time, starting at
' Double.MaxValue.
Imports System.Collections.Generic

Public Class LapOverviewStint

  Public Property Laps As New Dictionary(Of Guid, LapOverviewLap)

  Public Property StintID As Guid

  Public Property BestLapTime As Double = Double.MaxValue

  Public Sub New(ByVal aStintID As Guid)
    StintID = aStintID
  End Sub

End Class
