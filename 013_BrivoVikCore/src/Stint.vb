''' <summary>
''' Tracks one stint of a car, with laps fed one at a time through AddNewLap, which updates lap
''' counts, energy use and three lap samples and then recomputes the stint results through EndStint.
''' The samples hold every non-pit lap with elapsed time and validity, the green laps only, and a
''' sanitized subset of green laps that stay under a cutoff 20% above their mean.
''' GetStintAnalysisResult turns a sample into degradation, lap count, average and variance, stored
''' in StintAnalysisResult. The second constructor rebuilds a finished stint from stored results and
''' leaves the lap samples empty.
''' </summary>
Public Class Stint
    Inherits BrivoVik.Core.BaseCompetitorItem
    Implements IStint

#Region " Private and Public fields"
    Private myStintID As System.Guid
    Private myCarID As String
    Private myStintIndex As Integer
    Private myStartingLap As Integer
    Private myStartingTime As Double
    Private myStintEndTime As Double
    ''' <summary>
    ''' Incremented for every yellow lap, pit laps included, because the count happens before the
    ''' pit-lap check in AddNewLap.
    ''' </summary>
    Private myNumberOfYellowLaps As Integer = 0
    ''' <summary>
    ''' Set from the latest lap number rather than counted, so it always spans StartingLap through
    ''' the last lap added.
    ''' </summary>
    Private myTotalNumberOfLaps As Integer = 0
    ''' <summary>
    ''' Column order matters: lap number, lap time, elapsed time, and 1 or 0 for validity; EndStint
    ''' and GetStintAnalysisResult read columns by position.
    ''' </summary>
    Private myAllLaps As Meta.Numerics.Statistics.MultivariateSample = New Meta.Numerics.Statistics.MultivariateSample("LapNumber", "Laptime", "ElapsedTime", "IsValid")
    ''' <summary>
    ''' Green laps only; EndStint filters these into mySanitizedLaps.
    ''' </summary>
    Private myAllGreenLaps As Meta.Numerics.Statistics.MultivariateSample = New Meta.Numerics.Statistics.MultivariateSample("LapNumber", "Laptime")
    ''' <summary>
    ''' Rebuilt from scratch on every EndStint call, so it always reflects the current cutoff.
    ''' </summary>
    Private mySanitizedLaps As Meta.Numerics.Statistics.MultivariateSample = New Meta.Numerics.Statistics.MultivariateSample("LapNumber", "Laptime")
#End Region

    Public Property FullStintResult As StintAnalysisResult
    Public Property SanitizedStintResult As StintAnalysisResult

#Region "DriverInfo"

    Public Property DriverID As String = "" Implements IStint.DriverID
    Public Property DriverOverridden As Boolean = False Implements IStint.DriverOverridden

#End Region

    Public Property HasCrossedSectorAfterPitOut As Boolean = False Implements IStint.HasCrossedSectorAfterPitOut

#Region "Energy tracking"
    ' Per-stint energy
    Public Property EnergyAtStintStart As Double? = Nothing Implements IStint.EnergyAtStintStart
    Public Property EnergyConsumedInStint As Double? = Nothing Implements IStint.EnergyConsumedInStint

    ' Derived average calculated from accumulated green deltas
    Public ReadOnly Property EnergyAveragePerGreenLap As Double? Implements IStint.EnergyAveragePerGreenLap
        Get
            ' Only green laps that produced a non-negative delta are counted, e.g. 6.0 consumed
            ' over 3 laps gives 2.0; Nothing until at least one green delta exists.
            If myEnergyConsumedOnGreenLaps.HasValue AndAlso myGreenLapEnergyCount > 0 Then
                Return myEnergyConsumedOnGreenLaps.Value / myGreenLapEnergyCount
            End If
            Return Nothing
        End Get
    End Property

    ' Derived average calculated from accumulated yellow deltas
    Public ReadOnly Property EnergyAveragePerYellowLap As Double? Implements IStint.EnergyAveragePerYellowLap
        Get
            If myEnergyConsumedOnYellowLaps.HasValue AndAlso myYellowLapEnergyCount > 0 Then
                Return myEnergyConsumedOnYellowLaps.Value / myYellowLapEnergyCount
            End If
            Return Nothing
        End Get
    End Property

    ' Derived overall average across green and yellow laps
    Public ReadOnly Property EnergyAveragePerLap As Double? Implements IStint.EnergyAveragePerLap
        Get
            Dim totalEnergy As Double? = Nothing
            ' Weighted by laps rather than averaging the two averages: 6.0 over 3 green laps plus
            ' 1.0 over 1 yellow lap gives 7.0 / 4 = 1.75.
            Dim totalCount As Integer = myGreenLapEnergyCount + myYellowLapEnergyCount
            If totalCount > 0 Then
                If myEnergyConsumedOnGreenLaps.HasValue OrElse myEnergyConsumedOnYellowLaps.HasValue Then
                    totalEnergy = (myEnergyConsumedOnGreenLaps.GetValueOrDefault + myEnergyConsumedOnYellowLaps.GetValueOrDefault) / totalCount
                End If
            End If
            Return totalEnergy
        End Get
    End Property

    ' Internal accumulation state
    Private myLastLapEnergyRemaining As Double? = Nothing
    ''' <summary>
    ''' These stay Nothing until the first delta of their status arrives, which lets the averages
    ''' tell no data apart from zero consumption.
    ''' </summary>
    Private myEnergyConsumedOnGreenLaps As Double? = Nothing
    Private myEnergyConsumedOnYellowLaps As Double? = Nothing
    Private myGreenLapEnergyCount As Integer = 0
    Private myYellowLapEnergyCount As Integer = 0
#End Region

    ''' <summary>
    ''' A replacement sample must keep the same four-column layout, since EndStint reads its columns
    ''' by index.
    ''' </summary>
    Public Property AllLaps As Meta.Numerics.Statistics.MultivariateSample Implements IStint.AllLaps
        Get
            Return myAllLaps
        End Get
        Set(value As Meta.Numerics.Statistics.MultivariateSample)
            myAllLaps = value
        End Set
    End Property

    ' property readers
    Public ReadOnly Property StintID As Guid Implements IStint.StintID
        Get
            Return myStintID
        End Get
    End Property

    Public ReadOnly Property StartingLap As Integer Implements IStint.StartingLap
        Get
            Return myStartingLap
        End Get
    End Property

    Public ReadOnly Property StartTime As Double Implements IStint.StartTime
        Get
            Return myStartingTime
        End Get
    End Property

    ''' <summary>
    ''' Derived as total minus yellow, so pit laps and laps under any non-yellow status count as
    ''' green here.
    ''' </summary>
    Public ReadOnly Property NumberOfGreenLaps As Integer Implements IStint.NumberOfGreenLaps
        Get
            Return myTotalNumberOfLaps - myNumberOfYellowLaps
        End Get
    End Property

    Public ReadOnly Property TotalNumberOfLaps As Integer Implements IStint.TotalNumberOfLaps
        Get
            Return myTotalNumberOfLaps
        End Get
    End Property

    ''' <summary>
    ''' With StartingLap 10 and 5 laps, LastLap is 14; before any lap is added it is StartingLap -
    ''' 1.
    ''' </summary>
    Public ReadOnly Property LastLap As Integer Implements IStint.LastLap
        Get
            Return myStartingLap + myTotalNumberOfLaps - 1
        End Get
    End Property

    Public ReadOnly Property StintIndex As Integer Implements IStint.StintIndex
        Get
            Return myStintIndex
        End Get
    End Property

    Friend Sub SetStintIndex(aStintIndex As Integer) Implements IStint.SetStintIndex
        myStintIndex = aStintIndex
    End Sub

    Public ReadOnly Property EndTime As Double Implements IStint.EndTime
        Get
            Return myStintEndTime
        End Get
    End Property

#Region "Constructors"
    ''' <summary>
    ''' Used for a stint recorded live: lap counts start at zero and the end time stays 0 until the
    ''' first lap arrives through AddNewLap.
    ''' </summary>
    Public Sub New(aStartingLap As Integer, aStintIndex As Integer, aStartingTime As Double, aDBInbox As SelectResultInbox, aUIUpdateManager As UIUpdateMessageManager, aCarID As String, aStintID As Guid, aSectorInfoList As List(Of SectorTimeInfo), aNonTrackSectorList As List(Of SectorTimeInfo), aStatsSettingsContainer As StatisticsSettingsContainer)
        MyBase.New(aUIUpdateManager, Definitions.Enums.eCompetitorLevel.Stint, New String() {"StintID"}, New String() {aStintID.ToString}, aDBInbox, aCarID, CStr(aStintIndex), aStatsSettingsContainer, "StintID")
        myStintID = aStintID
        myCarID = aCarID
        myStartingLap = aStartingLap
        myStintIndex = aStintIndex
        myStartingTime = aStartingTime
        UpdateTrackInfo(aSectorInfoList, aNonTrackSectorList)
    End Sub

    ''' <summary>
    ''' Restores a stored stint; the yellow lap count is derived as total minus green, and because
    ''' the lap samples start empty, a later EndStint would replace the stored results with ones
    ''' computed from laps added afterwards.
    ''' </summary>
    Public Sub New(aFullInfo As StintAnalysisResult, aSanitizedInfo As StintAnalysisResult, aTotalNumberOfLaps As Integer, aGreenNumberOfLaps As Integer, aStintIndex As Integer, aStartingLap As Integer, aStartingTime As Double, anEndTime As Double, aStintID As Guid, aDBInbox As SelectResultInbox, aUIUpdateManager As UIUpdateMessageManager, aCarID As String, aDriverID As String, aStatsSettingsContainer As StatisticsSettingsContainer)
        MyBase.New(aUIUpdateManager, Definitions.Enums.eCompetitorLevel.Stint, New String() {"StintID"}, New String() {aStintID.ToString}, aDBInbox, aCarID, CStr(aStintIndex), aStatsSettingsContainer, "StintID")
        myCarID = aCarID
        myStintID = aStintID
        DriverID = aDriverID
        FullStintResult = aFullInfo
        SanitizedStintResult = aSanitizedInfo
        myTotalNumberOfLaps = aTotalNumberOfLaps
        myNumberOfYellowLaps = aTotalNumberOfLaps - aGreenNumberOfLaps
        myStintIndex = aStintIndex
        myStartingLap = aStartingLap
        myStartingTime = aStartingTime
        myStintEndTime = anEndTime
    End Sub

#End Region

    Public Function AddNewLap(lapNumber As Integer, laptime As Double, aTrackStatus As Core.Definitions.Enums.eTrackStatus, lapElapsedTime As Double, anIsValid As Boolean, anIsPitLap As Boolean, anAllowFirstLapAsBest As Boolean, Optional anEnergyRemaining As Double? = Nothing) As Boolean
        ' Taken from the lap number, so a gap still counts: starting lap 10 and lap 13 gives 4
        ' laps.
        myTotalNumberOfLaps = (lapNumber - myStartingLap) + 1
        ' Counted before the pit check, so a yellow pit lap still raises the yellow count even
        ' though it returns early below.
        If Definitions.TrackStatusHelpers.IsTrackStatusYellow(aTrackStatus) Then
            myNumberOfYellowLaps += 1
        End If

        ' In the case of a pit-stop-lap, do NOT add the laps to the statistics
        If Not anIsPitLap Then
            ' Validity is stored as 1 or 0 so it can enter the regression as a numeric column.
            myAllLaps.Add(New Double() {lapNumber, laptime, lapElapsedTime, If(anIsValid, 1, 0)})
            If Definitions.TrackStatusHelpers.IsTrackStatusGreen(aTrackStatus) Then
                myAllGreenLaps.Add(New Double() {lapNumber, laptime})
                ' Only green laps can update the best-lap tracking in the base class.
                UpdateBestXLaps(laptime, anAllowFirstLapAsBest)
            End If
            ' Pit laps skip this, so the next lap's delta spans the pit lap; a refuel there shows
            ' as a negative delta, which is dropped.
            AccumulateLapEnergy(aTrackStatus, anEnergyRemaining)
            ' Results are recomputed after every lap, with this lap's elapsed time as the
            ' provisional end time.
            EndStint(False, lapElapsedTime)
        Else
            Return False
        End If

        ' True only when this lap survived the 20% cutoff; rows are matched on lap number and lap
        ' time, so a yellow lap, never in the sanitized sample, gives False.
        Return mySanitizedLaps.Contains(New Double() {lapNumber, laptime})

    End Function

    ''' <summary>
    ''' Turns absolute remaining-energy readings into per-lap consumption, split by track status.
    ''' </summary>
    Private Sub AccumulateLapEnergy(aTrackStatus As Core.Definitions.Enums.eTrackStatus, anEnergyRemaining As Double?)

        ' A lap without a reading keeps the previous reading, so the next delta covers both laps
        ' but is counted as one.
        If Not anEnergyRemaining.HasValue Then Exit Sub

        ' The first reading of the stint is compared against EnergyAtStintStart; if that is
        ' Nothing too, this lap only seeds the previous value.
        Dim previous = If(myLastLapEnergyRemaining.HasValue, myLastLapEnergyRemaining, EnergyAtStintStart)
        myLastLapEnergyRemaining = anEnergyRemaining

        If Not previous.HasValue Then Exit Sub

        ' Example: previous 50.0 and current 47.5 give a delta of 2.5.
        Dim delta = previous.Value - anEnergyRemaining.Value

        ' Negative delta usually means pit-stop fuel add — skip to keep averages clean
        If delta < 0 Then Exit Sub

        ' Laps that are neither green nor yellow still update the previous reading but add no
        ' delta.
        If Definitions.TrackStatusHelpers.IsTrackStatusGreen(aTrackStatus) Then
            myEnergyConsumedOnGreenLaps = myEnergyConsumedOnGreenLaps.GetValueOrDefault + delta
            myGreenLapEnergyCount += 1
        ElseIf Definitions.TrackStatusHelpers.IsTrackStatusYellow(aTrackStatus) Then
            myEnergyConsumedOnYellowLaps = myEnergyConsumedOnYellowLaps.GetValueOrDefault + delta
            myYellowLapEnergyCount += 1
        End If
    End Sub

    Public Sub UpdateStintStartTime(aStartTime As Double) Implements IStint.UpdateStintStartTime
        myStartingTime = aStartTime
    End Sub

    Public Sub UpdateStintStartLapNumber(aStartingLapNumber As Integer) Implements IStint.UpdateStintStartLapNumber
        myStartingLap = aStartingLapNumber
    End Sub

    Public Sub UpdateStintEndTime(anEndTime As Double) Implements IStint.UpdateStintEndTime
        myStintEndTime = anEndTime
    End Sub

    Public Sub EndStint(isEnd As Boolean, anEndTime As Double) Implements IStint.EndStint
        myStintEndTime = anEndTime
        ' Cleared first because the cutoff moves with the green mean, so a lap kept earlier can
        ' drop out later.
        mySanitizedLaps.Clear()
        ' Example: green laps 100, 101 and 130 have mean 110.33 and cutoff 132.4, so all are kept;
        ' adding 160 moves the mean to 122.75 and the cutoff to 147.3, dropping only 160.
        Dim cutoff As Double = myAllGreenLaps.Column(1).Mean * 1.2 ' 20% slower than average on a green lap = will be ignored as it is a pit-lap
        For i As Integer = 0 To myAllGreenLaps.Count - 1
            ' Strictly below the cutoff; a lap exactly at it is excluded.
            If myAllGreenLaps.Column(1)(i) < cutoff Then
                mySanitizedLaps.Add(myAllGreenLaps(i))
            End If
        Next
        SanitizedStintResult = GetStintAnalysisResult(mySanitizedLaps)

        ' Regressing Laptime on the three other columns needs more rows than parameters. With 3 or
        ' 4 laps, or when IsValid is the same on every lap, only LapNumber and Laptime are kept.
        If myAllLaps.Count = 3 OrElse myAllLaps.Count = 4 OrElse (myAllLaps.Count >= 5 AndAlso myAllLaps.Column(3).Variance = 0) Then
            ' Copies lap number and lap time row by row, keeping the original order.
            Dim allLapsWithoutElapsedTime As Meta.Numerics.Statistics.MultivariateSample = New Meta.Numerics.Statistics.MultivariateSample("LapNumber", "Laptime")
            For i As Integer = 0 To myAllLaps.Count - 1
                allLapsWithoutElapsedTime.Add(New Double() {myAllLaps.Column(0)(i), myAllLaps.Column(1)(i)})
            Next
            FullStintResult = GetStintAnalysisResult(allLapsWithoutElapsedTime)
        Else
            ' Reached with 1 or 2 laps, which never regress, or with 5 or more laps whose validity
            ' varies.
            FullStintResult = GetStintAnalysisResult(myAllLaps)
        End If
    End Sub

    ''' <summary>
    ''' With three or more rows, degradation is the first parameter estimate of a regression of lap
    ''' time (column 1) on the other columns, alongside lap-time mean and variance; fewer rows use
    ''' the simple cases below.
    ''' </summary>
    Private Function GetStintAnalysisResult(aSample As Meta.Numerics.Statistics.MultivariateSample) As StintAnalysisResult

        Try
            If aSample.Count > 2 Then
                Dim _degradation As Double = aSample.LinearRegression(1).Parameters.Item(0).Estimate.Value
                Dim _average As Double = aSample.Column(1).Mean
                Dim _variance As Double = aSample.Column(1).Variance
                Dim _count As Integer = aSample.Count
                Return New StintAnalysisResult(_degradation, _count, _average, _variance)
            ElseIf aSample.Count = 2 Then
                Dim _degradation As Double = aSample.Column(1)(1) - aSample.Column(1)(0)
                Dim _average As Double = (aSample.Column(1)(0) + aSample.Column(1)(1)) / 2
                Dim _variance As Double = 0
                Dim _count As Integer = aSample.Count
                Return New StintAnalysisResult(_degradation, _count, _average, _variance)
            ElseIf aSample.Count = 1 Then
                Dim _degradation As Double = 0
                Dim _average As Double = aSample.Column(1)(0)
                Dim _variance As Double = 0
                Dim _count As Integer = aSample.Count
                Return New StintAnalysisResult(_degradation, _count, _average, _variance)
            End If

        Catch e As Meta.Numerics.Statistics.InsufficientDataException
            ' Not enough samples to get Variance. Remove it and then try again
            Dim tmp = New Meta.Numerics.Statistics.MultivariateSample("LapNumber", "Laptime")
            ' Keeps only lap number and lap time, then retries through the same count rules.
            For i As Integer = 0 To aSample.Count - 1
                tmp.Add(New Double() {aSample.Column(0)(i), aSample.Column(1)(i)})
            Next
            Return GetStintAnalysisResult(tmp)
        Catch ex As Exception
            ' Any other failure yields Nothing, so FullStintResult or SanitizedStintResult can end
            ' up Nothing.
            Return Nothing
        End Try

        ' Reached when the sample is empty.
        Return Nothing
    End Function

    Public Function GetTotalNumberOfLaps(aNumberOfLapsCompletedOverall As Integer) As Integer Implements IStint.GetTotalNumberOfLaps
        ' Counts the starting lap itself: starting lap 10 with 14 laps completed overall gives 5.
        Return (aNumberOfLapsCompletedOverall - myStartingLap) + 1
    End Function

    Public Function GetTotalNumberOfGreenLaps(aNumberOfLapsCompletedOverall As Integer) As Integer Implements IStint.GetTotalNumberOfGreenLaps
        ' Subtracts only yellow laps added so far, so laps not yet passed to AddNewLap are all
        ' treated as green.
        Return (GetTotalNumberOfLaps(aNumberOfLapsCompletedOverall) - myNumberOfYellowLaps)
    End Function
End Class

''' <summary>
''' Holds the four values GetStintAnalysisResult computes, as public mutable fields.
''' </summary>
Public Class StintAnalysisResult
    ''' <summary>
    ''' Lap-time change per stint sample: a regression estimate, or last minus first for two laps.
    ''' </summary>
    Public Degredation As Double
    Public TotalNumberOfLaps As Integer
    Public AverageLaptime As Double
    Public LaptimeVariance As Double

    Public Sub New(aDeg As Double, aNumLaps As Integer, anAvg As Double, aVar As Double)
        Degredation = aDeg
        TotalNumberOfLaps = aNumLaps
        AverageLaptime = anAvg
        LaptimeVariance = aVar
    End Sub
End Class
