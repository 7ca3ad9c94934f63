''' <summary>
''' Snapshot of a car's sector span and progress ratio. The ratio is time in sector over average
''' sector time, forced to 0 when either value is non-positive and capped at 1. For example, 7 of 15
''' gives about 0.467. The covered angle is ratio × length.
''' </summary>
Public Class CircleTrackMapCarParameters

    Public Property CurrentSectorRatio As Double
    Public Property CurrentSectorAngleLength As Double
    Public Property CurrentSectorAngleOffset As Double

    Public Sub New(aCurrentSectorAngleLength As Double, aCurrentSectorAngleOffset As Double, aTimeInSector As Double, anAverageSectorTime As Double)
        CurrentSectorAngleLength = aCurrentSectorAngleLength
        CurrentSectorAngleOffset = aCurrentSectorAngleOffset
        SetSectorRatio(aTimeInSector, anAverageSectorTime)
    End Sub

    Public Sub SetSectorRatio(aTimeInSector As Double, anAverageSectorTime As Double)
        If aTimeInSector <= 0 Then
            CurrentSectorRatio = 0
            Exit Sub
        End If
        If anAverageSectorTime <= 0 Then
            CurrentSectorRatio = 0
            Exit Sub
        End If
        Dim ratio As Double = aTimeInSector / anAverageSectorTime
        ' A car that has overrun the estimate, such as 18 of 15, stays at the sector's end rather
        ' than passing it.
        If ratio > 1 Then
            CurrentSectorRatio = 1
        Else
            CurrentSectorRatio = ratio
        End If
    End Sub

    Public Function GetCurrentSectorAngle() As Double
        Return CurrentSectorRatio * CurrentSectorAngleLength
    End Function

End Class
