''' <summary>
''' Holds the sector a car is currently in and estimates how far into it the car has gone. The
''' estimate is the time spent in the sector divided by the average sector time, clamped to 0..1,
''' times the sector length. The constructor stores the sector bounds and then sets the ratio, and
''' SetSectorRatio can be called again as time advances.
''' </summary>
Public Class FullTrackMapCarParameters
    Public Property CurrentSectorRatio As Double
    Public Property CurrentSectorStartDistance As Double
    Public Property CurrentSectorLength As Double
    Public Property CurrentSectorStartIndex As Integer
    Public Property CurrentSectorEndIndex As Integer

    Public Sub New(aCurrentSectorStartDistance As Double, aCurrentSectorLength As Double, aCurrentSectorStartIndex As Integer, aCurrentSectorEndIndex As Integer, aTimeInSector As Double, anAverageSectorTime As Double)

        Me.CurrentSectorStartDistance = aCurrentSectorStartDistance
        Me.CurrentSectorLength = aCurrentSectorLength
        Me.CurrentSectorStartIndex = aCurrentSectorStartIndex
        Me.CurrentSectorEndIndex = aCurrentSectorEndIndex
        SetSectorRatio(aTimeInSector, anAverageSectorTime)
    End Sub


    ''' <summary>
    ''' Example: 12 s in a sector with a 30 s average gives 0.4, and 40 s is capped at 1. A zero or
    ''' negative time in either argument gives 0, which also avoids dividing by zero.
    ''' </summary>
    Public Sub SetSectorRatio(ByVal aTimeInSector As Double, anAverageSectorTime As Double)
        If aTimeInSector <= 0 Then
            Me.CurrentSectorRatio = 0
        Else
            If anAverageSectorTime <= 0 Then
                Me.CurrentSectorRatio = 0
            Else
                Dim theRatio = (aTimeInSector / anAverageSectorTime)
                If theRatio > 1 Then
                    Me.CurrentSectorRatio = 1
                Else
                    Me.CurrentSectorRatio = theRatio
                End If
            End If
        End If

    End Sub


    Public Function GetCurrentSectorDistance() As Double
        ' The result is measured from the sector start, not from the lap start. For example, ratio
        ' 0.4 on a 500 m sector gives 200; CurrentSectorStartDistance is not added here.
        Return Me.CurrentSectorRatio * Me.CurrentSectorLength
    End Function

End Class
