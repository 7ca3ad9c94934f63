''' <summary>
''' Carries per-point tag data: an integer identifier plus in-lap and out-lap flags. The
''' three-argument constructor leaves IsEmpty at its default of False; only the four-argument
''' constructor can mark a point empty.
''' </summary>
Public Class PointTagObject

    Public Sub New(aChronoIdentifierValue As Integer, anIsInLap As Boolean, anIsOutLap As Boolean)
        ChronoIdentifierValue = aChronoIdentifierValue
        IsInLap = anIsInLap
        IsOutLap = anIsOutLap
    End Sub

    Public Sub New(aChronoIdentifierValue As Integer, anIsInLap As Boolean, anIsOutLap As Boolean, anIsEmpty As Boolean)
        ChronoIdentifierValue = aChronoIdentifierValue
        IsEmpty = anIsEmpty
        IsInLap = anIsInLap
        IsOutLap = anIsOutLap
    End Sub


    Public Property ChronoIdentifierValue As Integer

    Public Property IsEmpty As Boolean = False

    Public Property IsInLap As Boolean
    Public Property IsOutLap As Boolean

End Class
