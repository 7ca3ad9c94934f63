Imports BeldeVel.Core.NETStandard.Extensions

''' <summary>
''' Heat map colouring of a lap time against the best lap time of its group (stint or all laps).
''' </summary>
Public Module LapHeatMapColours

    ''' <summary>
    ''' The best lap is white; slower laps turn red, fully red at aLowerThresholdPercent percent
    ''' slower than the best (e.g. best 100.0 s, threshold 1.5: 101.5 s and slower are full red).
    ''' Empty while no valid lap or best lap is known.
    ''' </summary>
    Public Function GetColourForDelta(aLapTime As Double, aBestLapTime As Double, aLowerThresholdPercent As Double) As Color
        If Not aLapTime.IsValid OrElse aLapTime <= 0 OrElse Not aBestLapTime.IsValid OrElse aBestLapTime <= 0 Then
            Return Color.Empty
        End If
        Return WinFormsControls.Helpers.HeatMap.Calculate(aLapTime, aBestLapTime, aBestLapTime, aBestLapTime * (1 + aLowerThresholdPercent / 100), False)
    End Function

End Module
