Option Explicit On
Option Strict On
Imports System.CodeDom.Compiler
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BeldeVel.Core
Imports BrivoVik.Core.Definitions
Imports BeldeVel.DataManagement.Api.Models


Partial Public Class DataScoreboard

End Class

''' <summary>
''' Comparer for scoreboard order: a negative result puts x ahead of y.
''' </summary>
Public Class DataScoreboardSorter
    Implements IComparer(Of CarDataItem)

    ''' <summary>
    ''' Together with mySortAtSectors this picks the branch in Compare: both true gives sector-level
    ''' race order, race mode alone gives lap and finish-line order, and race mode off falls through
    ''' to fixed positions, WEC qualifying time or best lap.
    ''' </summary>
    Private isRaceMode As Boolean = False
    Private mySortAtSectors As Boolean

    Public Property RaceMode As Boolean
        Get
            Return Me.isRaceMode
        End Get
        Set(value As Boolean)
            Me.isRaceMode = value
        End Set
    End Property

    ''' <summary>
    ''' Read only when race mode is off and neither car has a fixed position; it then ranks by
    ''' WecQualiTime instead of BestLap.
    ''' </summary>
    Public Property WecQualiMode As Boolean

    ''' <summary>
    ''' Race mode starts off, so a new sorter orders by best lap until RaceMode is set, whatever
    ''' aSortAtSectors holds.
    ''' </summary>
    Public Sub New(ByVal aSortAtSectors As Boolean)
        Me.mySortAtSectors = aSortAtSectors
    End Sub

    Public Property SortAtSectors As Boolean
        Get
            Return Me.mySortAtSectors
        End Get
        Set(value As Boolean)
            Me.mySortAtSectors = value
        End Set
    End Property

    ''' <summary>
    ''' Each ordering branch ends on CarNumber, where the higher number sorts first, and returns 0
    ''' only when every key it checks is equal.
    ''' </summary>
    Public Function Compare(ByVal x As CarDataItem, ByVal y As CarDataItem) As Integer Implements IComparer(Of CarDataItem).Compare
        If x Is Nothing And y Is Nothing Then Return 0
        ' Nothing values sort after every car, so empty rows collect at the bottom.
        If x Is Nothing And y IsNot Nothing Then Return 1
        If x IsNot Nothing And y Is Nothing Then Return -1

        ' Race order at sector level: laps, then a higher sector index, then lower elapsed time,
        ' then the earlier crossing time of day.
        If isRaceMode AndAlso mySortAtSectors Then
            ' The lap counts are held in locals so the pending-lap increments below change only
            ' these locals, not the cars.
            Dim theXNumberOfLaps = x.NumberOfLapsCompleted
            Dim theYNumberOfLaps = y.NumberOfLapsCompleted
            If theXNumberOfLaps = theYNumberOfLaps Then
                ' With equal completed laps, a car that has crossed a sector since the start ranks
                ' ahead of one that has not, before any other key is looked at.
                If x.HasCrossedASectorAfterRaceStart = True And y.HasCrossedASectorAfterRaceStart = False Then
                    Return -1
                End If
                If y.HasCrossedASectorAfterRaceStart = True And x.HasCrossedASectorAfterRaceStart = False Then
                    Return 1
                End If
                ' While no car has crossed a sector since the start and all sit in sector 0, cars
                ' tied on laps keep the order of their last strip crossing, earliest first.
                If (y.HasCrossedASectorAfterRaceStart = False And x.HasCrossedASectorAfterRaceStart = False) AndAlso (x.CurrentSectorIndex = 0 And y.CurrentSectorIndex = 0) Then
                    If x.LastSessionTimeOfSectorStripCrossing < y.LastSessionTimeOfSectorStripCrossing Then Return -1
                    If x.LastSessionTimeOfSectorStripCrossing > y.LastSessionTimeOfSectorStripCrossing Then Return 1
                End If
            End If

            ' A car in sector 0 whose start/finish crossing is not yet received counts one lap
            ' more than completed, so it ranks with the lap it has started.
            If (x.CurrentSectorIndex = 0 And x.IsStartFinishReceived = False) Then
                ' Example: with both cars past a sector since the start, x on 5 laps in sector 0
                ' without its start/finish crossing counts 6 and ranks ahead of y on 5 laps in
                ' sector 2.
                theXNumberOfLaps += 1
            End If
            If (y.CurrentSectorIndex = 0 And y.IsStartFinishReceived = False) Then
                theYNumberOfLaps += 1
            End If

            If theXNumberOfLaps > theYNumberOfLaps Then
                Return -1
            ElseIf theXNumberOfLaps < theYNumberOfLaps Then
                Return 1
            ElseIf x.CurrentSectorIndex > y.CurrentSectorIndex Then
                Return -1
            ElseIf x.CurrentSectorIndex < y.CurrentSectorIndex Then
                Return 1
            ElseIf x.ElapsedTime > y.ElapsedTime Then
                Return 1
            ElseIf x.ElapsedTime < y.ElapsedTime Then
                Return -1
            ElseIf x.LastTimeOfDayOfSectorStripCrossing > y.LastTimeOfDayOfSectorStripCrossing Then
                Return 1
            ElseIf x.LastTimeOfDayOfSectorStripCrossing < y.LastTimeOfDayOfSectorStripCrossing Then
                Return -1
            ElseIf x.CarNumber > y.CarNumber Then
                Return -1
            ElseIf x.CarNumber < y.CarNumber Then
                Return 1
            Else
                Return 0
            End If
        ElseIf isRaceMode AndAlso mySortAtSectors = False Then
            ' Finish-line race order puts more completed laps first, then the smaller
            ' StartFinishElapsedTime, with no pending-lap adjustment. Example: 12 laps at 3600 s
            ' ranks ahead of 12 laps at 3610 s.
            Dim theXNumberOfLaps = x.NumberOfLapsCompleted
            Dim theYNumberOfLaps = y.NumberOfLapsCompleted
            If theXNumberOfLaps > theYNumberOfLaps Then
                Return -1
            ElseIf theXNumberOfLaps < theYNumberOfLaps Then
                Return 1
            ElseIf x.StartFinishElapsedTime > y.StartFinishElapsedTime Then
                Return 1
            ElseIf x.StartFinishElapsedTime < y.StartFinishElapsedTime Then
                Return -1
            ElseIf x.CarNumber > y.CarNumber Then
                Return -1
            ElseIf x.CarNumber < y.CarNumber Then
                Return 1
            Else
                Return 0
            End If
        ElseIf (x.HasFixedPosition) Then
            If (y.HasFixedPosition) Then
                If (x.Position < y.Position) Then Return -1
                If (x.Position > y.Position) Then Return 1
                Return 0
            Else
                Return 1
            End If
        ElseIf (y.HasFixedPosition) Then
            If (x.HasFixedPosition) Then
                If (x.Position < y.Position) Then Return 1 Else Return -1
            Else
                Return -1
            End If
        ElseIf WecQualiMode Then
            ' Smaller WecQualiTime sorts first, then the higher CarNumber.
            If x.WecQualiTime > y.WecQualiTime Then
                Return 1
            ElseIf x.WecQualiTime < y.WecQualiTime Then
                Return -1
            ElseIf x.CarNumber > y.CarNumber Then
                Return -1
            ElseIf x.CarNumber < y.CarNumber Then
                Return 1
            Else
                Return 0
            End If
        ElseIf (x.BestLap > y.BestLap) Then
            Return 1
        ElseIf (x.BestLap < y.BestLap) Then
            Return -1
        ElseIf (x.BestLapElapsedTime > y.BestLapElapsedTime) Then
            Return 1
        ElseIf (x.BestLapElapsedTime < y.BestLapElapsedTime) Then
            Return -1
        ElseIf (x.CarNumber > y.CarNumber) Then
            Return -1
        ElseIf (x.CarNumber < y.CarNumber) Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class
