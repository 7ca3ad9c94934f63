Option Strict On
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

''' <summary>
''' The only instance state is the pit stop times definition; every other method works purely from
''' its arguments, so one instance can serve many cars as long as they share that definition.
''' </summary>
Public Class RaceFinishEstimationCalculations
    ''' <summary>
    ''' Shared by all instances and used only for warnings, when a calculation throws or when the
    ''' stint loop trips its iteration guard.
    ''' </summary>
    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)

    ''' <summary>
    ''' Stays Nothing until UpdateNLSPitStopTimesDefinition is called. While it is Nothing, the VLN
    ''' pit stop mode yields Double.MaxValue, and the private PerformCalculation then returns
    ''' Nothing as soon as it needs a pit stop time.
    ''' </summary>
    Private myNLSPitStopTimesDefinition As Definitions.DataContainers.NLSPitStopTimesDefinition = Nothing
    ''' <summary>
    ''' Set the object that will be searched to get required pit stop times for the NLS race
    ''' </summary>
    ''' <param name="aNLSPitStopTimesDefinition"></param>
    Public Sub UpdateNLSPitStopTimesDefinition(aNLSPitStopTimesDefinition As Definitions.DataContainers.NLSPitStopTimesDefinition)
        ' Replaces the reference outright, so passing Nothing returns the VLN mode to its "cannot
        ' estimate" state.
        myNLSPitStopTimesDefinition = aNLSPitStopTimesDefinition
    End Sub

    ''' <summary>
    ''' Result of IsRaceFinished. NotFinished keeps the projection going, while the other two values
    ''' name the limit that was reached and are mapped to eRaceEndMode by
    ''' GetRaceEndModeFromRaceFinishMode.
    ''' </summary>
    Private Enum eRaceFinishMode
        NotFinished
        TimeLimited
        DistanceLimited
    End Enum

    '''<summary>
    ''' Create a <see cref=" StintLength"/> object to predict a full stint ending at the specified lap count or length of time
    ''' </summary>
    ''' <param name="aStintLengthLimit">Defines how to determine the length of the full stint</param>
    ''' <param name="anEstimatedLapTime">The estimated lap time used to convert lap count to time. Converting time to lap count uses this estimated lap time to generate a fractional lap count.</param>
    ''' <param name="aMaxStintTime">Time limit in seconds for a full stint</param>
    ''' <param name="aStintLengthParameters">Lap limit for a full stint</param>
    ''' <param name="aCarID">The car id for which we want to get the full stint length</param>
    ''' <param name="aCategoryId">The category id of the car</param>
    ''' <returns>A <see cref="StintLength"/> object. Returns Nothing if we are unable to create the stint length (usually because we don't have a lap time estimation for the car)</returns>
    ''' <remarks></remarks>
    Private Function GetFullStintLength(aStintLengthLimit As eStintLengthLimit, anEstimatedLapTime As Double, aMaxStintTime As Double, aStintLengthParameters As Definitions.DataContainers.StrategyParameterContainer(Of Integer), aCarID As String, aCategoryId As String, aNumberOfGreenLapsInLongestStint As Integer, aNumberOfYellowLapsInLongestStint As Integer, aYellowFlagFuelConsumptionScalingFactor As Double, anInLapRatio As Double, anOutLapRatio As Double) As StintLength
        Dim aFullStintTime As Double
        Dim aFullStintLapCount As Integer
        ' Raising the stint time limit to at least one lap keeps the time-limited lap count from
        ' collapsing. With a 100 s lap and in/out ratios of 0.9 and 0.8, a 100 s limit still
        ' yields one lap, whereas a 50 s limit would yield zero.
        If aMaxStintTime < anEstimatedLapTime Then
            aMaxStintTime = anEstimatedLapTime
        End If

        Select Case aStintLengthLimit
            Case eStintLengthLimit.LapLimited
                ' Integer.MaxValue from the helper means no lap count could be found or derived,
                ' so no stint can be built.
                aFullStintLapCount = GetLapLimitedStintLength(aStintLengthParameters, aCarID, aCategoryId, aNumberOfGreenLapsInLongestStint, aNumberOfYellowLapsInLongestStint, aYellowFlagFuelConsumptionScalingFactor)
                If aFullStintLapCount = Integer.MaxValue Then
                    Return Nothing
                End If
                ' A lap time of Double.MaxValue is the "no estimate yet" marker, and multiplying
                ' by it would give meaningless stint times.
                If anEstimatedLapTime = Double.MaxValue Then
                    Return Nothing
                End If
                ' The in lap and the out lap each count as only their ratio of a full lap.
                ' Example: 20 laps of 100 s with an in-lap ratio of 0.9 and an out-lap ratio of
                ' 0.8 give 2000 − 10 − 20 = 1970 s.
                aFullStintTime = (aFullStintLapCount * anEstimatedLapTime) - (anEstimatedLapTime * (1 - anInLapRatio)) - (anEstimatedLapTime * (1 - anOutLapRatio))
                Return New StintLength(aFullStintTime, aFullStintLapCount)
            Case eStintLengthLimit.TimeLimited
                If anEstimatedLapTime = Double.MaxValue OrElse aMaxStintTime = Double.MaxValue Then
                    Return Nothing 'Cannot perform calculations until we know the lap time estimate
                End If
                ' The two added laps are the in lap and out lap, whose reduced times are taken off
                ' the limit before counting full laps. Example: a 3600 s limit, 100 s laps and
                ' ratios 0.9/0.8 give floor((3600 − 170) / 100) + 2 = 36 laps, lasting 3570 s by
                ' the next line.
                aFullStintLapCount = CInt(Math.Floor((aMaxStintTime - (anEstimatedLapTime * (anInLapRatio + anOutLapRatio))) / anEstimatedLapTime) + 2)
                aFullStintTime = (aFullStintLapCount * anEstimatedLapTime) - (anEstimatedLapTime * (1 - anInLapRatio)) - (anEstimatedLapTime * (1 - anOutLapRatio))
                Return New StintLength(aFullStintTime, aFullStintLapCount)
            Case Else
                ' Thrown inside the public PerformCalculation's Try, so a new enum value reaches
                ' the caller as a logged warning and a Nothing result.
                Throw New NotImplementedException("Unknown eStintLengthLimit")
        End Select
    End Function

    ''' <summary>
    ''' Picks a lap count for a lap-limited stint in this order: the car's own value, then its
    ''' category's value, then a fuel-based count from the longest stint seen. A stored value counts
    ''' only when it is positive and not Integer.MaxValue. Integer.MaxValue is returned when even
    ''' the fuel-based count is impossible.
    ''' </summary>
    Private Function GetLapLimitedStintLength(aStintLengthParameters As Definitions.DataContainers.StrategyParameterContainer(Of Integer), aCarID As String, aCategoryId As String, aNumberOfGreenLapsInLongestStint As Integer, aNumberOfYellowLapsInLongestStint As Integer, aYellowFlagFuelConsumptionScalingFactor As Double) As Integer
        If aStintLengthParameters Is Nothing Then
            'We need to use the fuel-level in cars as a guide.
            If aNumberOfGreenLapsInLongestStint <= 0 OrElse aNumberOfYellowLapsInLongestStint = Integer.MaxValue Then
                Return Integer.MaxValue
            Else
                ' Yellow laps are scaled by the fuel factor before being added. Example: 25 green
                ' and 4 yellow laps at 0.5 give 27 laps. CInt rounds to the nearest integer, with
                ' halves going to the even neighbour, so 26.5 becomes 26.
                Return CInt(aNumberOfGreenLapsInLongestStint + (aNumberOfYellowLapsInLongestStint * aYellowFlagFuelConsumptionScalingFactor))
            End If
        Else
            Dim theValue As Integer = aStintLengthParameters.GetCarValue(aCarID)
            If theValue <> Integer.MaxValue AndAlso theValue > 0 Then
                Return theValue
            Else
                ' Reached when the car has no usable override; the category value is the second
                ' choice.
                theValue = aStintLengthParameters.GetCategoryValue(aCategoryId)
                If theValue <> Integer.MaxValue AndAlso theValue > 0 Then
                    Return theValue
                Else
                    If aNumberOfGreenLapsInLongestStint <= 0 OrElse aNumberOfYellowLapsInLongestStint = Integer.MaxValue Then
                        Return Integer.MaxValue
                    Else
                        Return CInt(aNumberOfGreenLapsInLongestStint + (aNumberOfYellowLapsInLongestStint * aYellowFlagFuelConsumptionScalingFactor))
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Shared, so callers without an instance can resolve a lap time. The container answers
    ''' Double.MaxValue when it holds nothing for the category or car, and the supplied average is
    ''' then used. That average can itself be Double.MaxValue, which callers test for.
    ''' </summary>
    Public Shared Function GetEstimatedLapTime(anEstimatedLapTimeContainer As Definitions.DataContainers.StrategyParameterContainer(Of Double), aCarId As String, aCategoryId As String, anEstimatedAverage As Double) As Double
        If anEstimatedLapTimeContainer Is Nothing Then
            Return anEstimatedAverage
        Else
            Dim theUserDefinedTime As Double = anEstimatedLapTimeContainer.GetValue(aCategoryId, aCarId, "")
            If theUserDefinedTime = Double.MaxValue Then
                Return anEstimatedAverage
            Else
                Return theUserDefinedTime
            End If
        End If
    End Function

    ''' <summary>
    ''' Resolves the per-lap slowdown applied by BuildEstimatedStintObjectForCurrentStint. With no
    ''' container or no stored value the result is 0, so every lap of the stint is projected at the
    ''' same pace.
    ''' </summary>
    Public Function GetEstimatedLapTimeDegradation(anEstimatedLapTimeDegradationContainer As Definitions.DataContainers.StrategyParameterContainer(Of Double), aCarId As String, aCategoryId As String) As Double
        If anEstimatedLapTimeDegradationContainer Is Nothing Then
            Return 0.0
        Else
            Dim theUserDefinedTime As Double = anEstimatedLapTimeDegradationContainer.GetValue(aCategoryId, aCarId, "")
            If theUserDefinedTime = Double.MaxValue Then
                Return 0.0
            Else
                Return theUserDefinedTime
            End If
        End If
    End Function

    ''' <summary>
    ''' Resolves the refuel rate used by the Calculated pit stop mode, falling back to the
    ''' container-wide default when no per-car or per-category value is stored.
    ''' </summary>
    Public Function GetRefuelRate(aRefuelRateContainer As Definitions.DataContainers.StrategyParameterContainer(Of Double), aCarId As String, aCategoryId As String, aDefaultRefuelRate As Double) As Double
        If aRefuelRateContainer Is Nothing Then
            Return aDefaultRefuelRate
        Else
            Dim theUserDefinedTime As Double = aRefuelRateContainer.GetValue(aCategoryId, aCarId, "")
            If theUserDefinedTime = Double.MaxValue Then
                Return aDefaultRefuelRate
            Else
                Return theUserDefinedTime
            End If
        End If
    End Function

    ''' <summary>
    ''' Decides whether a projected state is at or past the end of the race. Reaching the lap count
    ''' or the finish time exactly already counts as finished, and the race length mode chooses
    ''' which limit applies.
    ''' </summary>
    Private Function IsRaceFinished(aCurrentResult As EndOfStintState, aRaceFinishTime As Double, aRaceNumberOfLaps As Integer, aRaceLengthMode As eRaceLengthMode) As eRaceFinishMode
        Select Case aRaceLengthMode
            Case eRaceLengthMode.DistanceLimited
                If (aCurrentResult.TotalNumberOfLaps >= aRaceNumberOfLaps) Then
                    Return eRaceFinishMode.DistanceLimited
                Else
                    Return eRaceFinishMode.NotFinished
                End If
            ' All three time-limited modes are judged the same way here: only the projected
            ' elapsed time is compared with the finish time.
            Case eRaceLengthMode.TimeLimitedAverageSpeed, eRaceLengthMode.TimeLimitedNumberOfLaps, eRaceLengthMode.TimeLimCutOffTime
                If ((aCurrentResult.Time) >= aRaceFinishTime) Then
                    Return eRaceFinishMode.TimeLimited
                Else
                    Return eRaceFinishMode.NotFinished
                End If
            ' The lap limit is tested first, so a state past both limits reports DistanceLimited.
            Case eRaceLengthMode.DistanceAndTimeLimited
                If (aCurrentResult.TotalNumberOfLaps >= aRaceNumberOfLaps) Then
                    Return eRaceFinishMode.DistanceLimited
                ElseIf ((aCurrentResult.Time) >= aRaceFinishTime) Then
                    Return eRaceFinishMode.TimeLimited
                Else
                    Return eRaceFinishMode.NotFinished
                End If
            Case Else
                Throw New NotImplementedException("Unknown eRaceLengthMode")
        End Select
    End Function

    ''' <summary>
    ''' Returns the duration of one pit stop. The history average and the manually entered time are
    ''' returned unchanged, VLN asks the stored definition, and Calculated builds the stop from pit
    ''' lane time, fuelling and tyre work.
    ''' </summary>
    Private Function GetEstimatedPitstopTime(anEstimatedPitStopCalculationParameters As EstimatedPitStopCalculationParameters) As Double
        Select Case anEstimatedPitStopCalculationParameters.PitStopTimeCalculationSettings.PitStopLengthMode
            Case ePitStopLengthMode.AverageOfHistory
                Return anEstimatedPitStopCalculationParameters.PitStopTimeCalculationSettings.AveragePitStopTime
            Case ePitStopLengthMode.FixedPitStopTime
                Return anEstimatedPitStopCalculationParameters.PitStopTimeCalculationSettings.ManuallyEnteredPitStopTime
            Case ePitStopLengthMode.VLN
                ' A PitStopIndex of 0 marks the stop after the first stint. The pit-in moment and
                ' the official race length are passed on as session time and session length.
                Return GetMinimumPitStopLengthVLN(anEstimatedPitStopCalculationParameters.LengthOfPreviousStint, anEstimatedPitStopCalculationParameters.PitStopIndex = 0, anEstimatedPitStopCalculationParameters.TimeOfPitIn, anEstimatedPitStopCalculationParameters.OfficialRaceLength)
            Case ePitStopLengthMode.Calculated
                Dim aPitLaneTime As Double = anEstimatedPitStopCalculationParameters.PitStopTimeCalculationSettings.PitLaneTime
                Dim aRefuelRate As Double = anEstimatedPitStopCalculationParameters.PitStopTimeCalculationSettings.RefuelRate
                ' Fuelling time scales with the laps driven since the last stop. Example: a 20-lap
                ' stint at a rate of 0.5 needs 10 s of fuel; with 15 s of tyre work and 30 s of
                ' pit lane, the stop is 45 s in parallel or 55 s in series.
                Dim aFuelTime As Double = anEstimatedPitStopCalculationParameters.LengthOfPreviousStint * aRefuelRate
                Dim atyreTime = anEstimatedPitStopCalculationParameters.PitStopTimeCalculationSettings.TimeForTyreChange
                Dim aTotalServiceTime As Double
                If (anEstimatedPitStopCalculationParameters.PitStopTimeCalculationSettings.FuelTyresInParallel) Then
                    'the pit-stop time is the pit-lane-time plus the longest of the two parallel tasks.
                    aTotalServiceTime = Math.Max(aFuelTime, atyreTime)
                Else
                    ' Done one after the other, the two tasks add up.
                    aTotalServiceTime = aFuelTime + atyreTime
                End If
                Return aPitLaneTime + aTotalServiceTime
            Case Else
                Throw New NotImplementedException("Unknown ePitStopLengthMode")
        End Select
    End Function

    ''' <summary>
    ''' Returns Double.MaxValue while the session time is unknown or no definition has been set. The
    ''' private PerformCalculation treats that value as a reason to give up the projection.
    ''' </summary>
    Private Function GetMinimumPitStopLengthVLN(aNumberOfLapsInStint As Integer, anIsFirstStint As Boolean, aSessionTime As Double, aSessionLength As Double) As Double
        If aSessionTime = Double.MaxValue OrElse Double.IsInfinity(aSessionTime) OrElse myNLSPitStopTimesDefinition Is Nothing Then
            Return Double.MaxValue 'We can't estimate until we are actually in the race
        End If
        ' Example: a 3600 s session at session time 2500 s leaves 1100 s. The definition is
        ' queried with that remainder, whether this is the first stint, and the stint's lap count.
        Dim aTimeRemainingInSession As Double = aSessionLength - aSessionTime
        Return myNLSPitStopTimesDefinition.GetNLSStopTime(aTimeRemainingInSession, anIsFirstStint, aNumberOfLapsInStint)
    End Function

    ''' <summary>
    ''' Perform any trimming of the final stint to fit into the remaining time or lap remaining
    ''' </summary>
    ''' <param name="aStintStartState">The state at the end the second last stint</param>
    ''' <param name="aFinalStintResult">The final stint state without any trimming</param>
    ''' <param name="aRaceFinishTime">The planned time for the race to finish</param>
    ''' <param name="aRaceNumberOfLaps">The planned number of laps for the race</param>
    ''' <param name="aRaceLengthMode">The mode of the calculation (distance-limited or time-limited)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TrimFinalStint(aStintStartState As RaceFinishEstimationCalculations.StintLength, aFinalStintResult As RaceFinishEstimationCalculations.EndOfStintState, aRaceFinishTime As Double, officialRaceFinishTime As Double, aRaceNumberOfLaps As Integer, aRaceLengthMode As eRaceLengthMode, anEstimatedLapTime As Double, anOriginalPitStopTime As Double, aPitStopTimeCalculationSettings As PitStopTimeCalculationSettings, aOneLapAdded As Boolean, anInLapRatio As Double) As TrimFinalStintResult
        ' Cuts the stint that crosses the finish back to the point where the race actually ends.
        ' The returned pair holds the possibly shifted start of that stint and its trimmed end.
        Select Case aRaceLengthMode
            Case eRaceLengthMode.DistanceLimited
                Dim aCalcResult As TrimFinalStintResult = TrimFinalStintForDistanceLimited(aStintStartState, aFinalStintResult, aRaceNumberOfLaps, anEstimatedLapTime, anOriginalPitStopTime, aPitStopTimeCalculationSettings, officialRaceFinishTime)
                Return aCalcResult
            Case eRaceLengthMode.TimeLimitedAverageSpeed, eRaceLengthMode.TimeLimitedNumberOfLaps, eRaceLengthMode.TimeLimCutOffTime
                Dim aCalcResult As TrimFinalStintResult = TrimFinalStintForTimeLimited(aStintStartState, aFinalStintResult, aRaceFinishTime, anEstimatedLapTime, anOriginalPitStopTime, aPitStopTimeCalculationSettings, aOneLapAdded, officialRaceFinishTime, anInLapRatio)
                Return aCalcResult
            Case eRaceLengthMode.DistanceAndTimeLimited
                ' In combined mode both trims are computed and the one ending earlier wins, since
                ' the race ends at whichever limit is hit first. aStintStartState is passed ByRef,
                ' so a change made by the distance trim is already in place when the time trim
                ' runs.
                Dim aDistanceLimitedResult As TrimFinalStintResult = TrimFinalStintForDistanceLimited(aStintStartState, aFinalStintResult, aRaceNumberOfLaps, anEstimatedLapTime, anOriginalPitStopTime, aPitStopTimeCalculationSettings, officialRaceFinishTime)
                Dim aTimeLimitedResult As TrimFinalStintResult = TrimFinalStintForTimeLimited(aStintStartState, aFinalStintResult, aRaceFinishTime, anEstimatedLapTime, anOriginalPitStopTime, aPitStopTimeCalculationSettings, aOneLapAdded, officialRaceFinishTime, anInLapRatio)
                If aDistanceLimitedResult.StintLength.Time < aTimeLimitedResult.StintLength.Time Then
                    Return aDistanceLimitedResult
                Else
                    Return aTimeLimitedResult
                End If
            Case Else
                Throw New NotImplementedException("Unknown eRaceLengthMode")
        End Select
    End Function

    ''' <summary>
    ''' Trims a time-limited final stint so that it keeps the lap that carries the car across the
    ''' finish time and drops every lap after it. In Calculated pit mode it also moves the stint
    ''' (and its start) earlier by the time a shorter fuel stop saves.
    ''' </summary>
    Private Function TrimFinalStintForTimeLimited(ByRef aStintStartState As RaceFinishEstimationCalculations.StintLength,
                                                 aFinalStintResult As RaceFinishEstimationCalculations.EndOfStintState, aRaceFinishTime As Double,
                                                 anEstimatedLapTime As Double, anOriginalPitStopTime As Double, aPitStopTimeCalculationSettings As PitStopTimeCalculationSettings,
                                                 aOneLapAdded As Boolean, officialRaceLength As Double, anInLapRatio As Double) As TrimFinalStintResult
        'We need to drop a final partial stint and possibly an extra lap at the end because we are over the finish time
        Dim aTimeToEnd = aFinalStintResult.Time - aRaceFinishTime

        ' Example: the untrimmed stint ends at 10250 s, the finish is 10000 s, laps are 100 s and
        ' the in-lap ratio is 0.9. The overshoot of 250 s is more than the 90 s in lap, so at
        ' least one lap goes.
        Dim aLapsToDrop As Integer = If(aTimeToEnd > (anEstimatedLapTime * anInLapRatio), 1, 0)
        Dim aTimeToDrop As Double = 0
        If aLapsToDrop = 1 Then
            aTimeToDrop = anEstimatedLapTime * anInLapRatio
            ' Continuing the example: 1 + floor((250 − 90) / 100) = 2 laps are dropped, and by the
            ' next line the time dropped is 90 + 100 = 190 s. The stint now ends at 10060 s, 60 s
            ' past the finish.
            aLapsToDrop = CInt(aLapsToDrop + Math.Floor((aTimeToEnd - (anEstimatedLapTime * anInLapRatio)) / anEstimatedLapTime))

            aTimeToDrop += (aLapsToDrop - 1) * anEstimatedLapTime
        End If

        Dim aNumberOfLapsInStint As Integer = aFinalStintResult.StintNumberOfLaps - aLapsToDrop
        'Now, trim the partial stint that takes us out of the race
        Dim endTime = aFinalStintResult.Time - aTimeToDrop
        aTimeToEnd = endTime - aRaceFinishTime

        ' Only the Calculated mode depends on lap count, because fuelling time grows with laps. A
        ' Nothing start state stops the AndAlso before the settings are read, which lets callers
        ' pass Nothing settings together with a Nothing start state.
        If aStintStartState IsNot Nothing AndAlso aPitStopTimeCalculationSettings.PitStopLengthMode = ePitStopLengthMode.Calculated Then
            ' Index −1 and zero times are placeholders. In Calculated mode only the lap count
            ' enters the result.
            Dim aEstimatedPitstopTime As Double = GetEstimatedPitstopTime(New EstimatedPitStopCalculationParameters(aPitStopTimeCalculationSettings, -1, aNumberOfLapsInStint, 0, 0, officialRaceLength))
            ' Time saved by the shorter stop, because fewer laps need fuel. Example: an original
            ' 55 s stop recalculated at 50 s gives a 5 s margin.
            Dim aPitStopTimeMargin As Double = anOriginalPitStopTime - aEstimatedPitstopTime
            ' If moving the stint earlier by the margin would pull its end before the finish, one
            ' dropped lap is restored so that the car still crosses the line after the finish
            ' time. The margin is then recalculated for the longer stint.
            If aTimeToEnd < aPitStopTimeMargin Then
                aLapsToDrop -= 1
                aNumberOfLapsInStint += 1
                endTime += anEstimatedLapTime
                aEstimatedPitstopTime = GetEstimatedPitstopTime(New EstimatedPitStopCalculationParameters(aPitStopTimeCalculationSettings, -1, aNumberOfLapsInStint, 0, 0, officialRaceLength))
                aPitStopTimeMargin = anOriginalPitStopTime - aEstimatedPitstopTime
            End If
            endTime -= aPitStopTimeMargin
            ' The start state is shifted by the same margin, so the stint's duration is unchanged
            ' and only its placement moves.
            aStintStartState = New StintLength(aStintStartState.Time - aPitStopTimeMargin, aStintStartState.NumberOfLaps)
        ElseIf aStintStartState Is Nothing Then
            'Without a start state there is no pit stop time to change
        End If

        If aOneLapAdded Then
            ' This extra drop is cancelled by the +1 added to the lap totals below, so the flag
            ' changes neither the lap count nor the end time.
            aLapsToDrop += 1
        End If

        ' When every lap of the stint was dropped, the single lap that crosses the finish is put
        ' back, both in time and in the lap total.
        If aNumberOfLapsInStint <= 0 Then
            'Then there is only one lap left in the full-stint, no need to bother with it
            Return New TrimFinalStintResult(aStintStartState, New StintLength(endTime + anEstimatedLapTime, aFinalStintResult.TotalNumberOfLaps - aLapsToDrop + 1 + If(aOneLapAdded, 1, 0)))
        Else
            Return New TrimFinalStintResult(aStintStartState, New StintLength(endTime, aFinalStintResult.TotalNumberOfLaps - aLapsToDrop + If(aOneLapAdded, 1, 0)))
        End If
    End Function

    ''' <summary>
    ''' Trims a distance-limited final stint to end exactly at the race's lap count. Each lap over
    ''' the limit is removed at the estimated lap time, and in Calculated mode the start and end are
    ''' moved earlier by the time a shorter fuel stop saves.
    ''' </summary>
    Private Function TrimFinalStintForDistanceLimited(ByRef aStintStartState As RaceFinishEstimationCalculations.StintLength, aFinalStintResult As RaceFinishEstimationCalculations.EndOfStintState, aRaceNumberOfLaps As Integer, anEstimatedLapTime As Double, anOriginalPitStopTime As Double, aPitStopTimeCalculationSettings As PitStopTimeCalculationSettings, officialRaceLength As Double) As TrimFinalStintResult
        ' Example: a stint of 20 laps that would end on total lap 105 of a 100-lap race drops 5
        ' laps, keeping 15, and its end time moves back by 5 lap times.
        Dim aNumberOfLapsToDrop As Integer = aFinalStintResult.TotalNumberOfLaps - aRaceNumberOfLaps
        'We need to drop a final partial stint
        Dim aNumberOfLapsInStint As Integer = aFinalStintResult.StintNumberOfLaps - aNumberOfLapsToDrop
        Dim aTotalNumberOflaps = aFinalStintResult.TotalNumberOfLaps - (aFinalStintResult.TotalNumberOfLaps - aRaceNumberOfLaps)
        'Now, trim the partial stint that takes us out of the race
        Dim aTime As Double = aFinalStintResult.Time - ((aFinalStintResult.TotalNumberOfLaps - aRaceNumberOfLaps) * anEstimatedLapTime)
        If aStintStartState IsNot Nothing AndAlso aPitStopTimeCalculationSettings.PitStopLengthMode = ePitStopLengthMode.Calculated Then
            Dim aEstimatedPitstopTime As Double = GetEstimatedPitstopTime(New EstimatedPitStopCalculationParameters(aPitStopTimeCalculationSettings, -1, aNumberOfLapsInStint, 0, 0, officialRaceLength))
            Dim aPitStopTimeCorrection As Double = anOriginalPitStopTime - aEstimatedPitstopTime
            ' Start and end move together by the correction, so the trimmed stint keeps its
            ' length.
            aStintStartState = New StintLength(aStintStartState.Time - aPitStopTimeCorrection, aStintStartState.NumberOfLaps)
            aTime -= aPitStopTimeCorrection
        End If

        ' When the stint would have no laps left, the result holds a one-lap duration and a lap
        ' count of 1 rather than an absolute end time and total.
        If aNumberOfLapsInStint <= 0 Then
            'Then there is only one lap left in the full-stint, no need to bother with it
            Return New TrimFinalStintResult(aStintStartState, New StintLength(anEstimatedLapTime, 1))
        Else
            Return New TrimFinalStintResult(aStintStartState, New StintLength(aTime, aTotalNumberOflaps))
        End If
    End Function


    ''' <summary>
    ''' Builds the lap-by-lap projection of the stint the car is in now, from the latest
    ''' start/finish crossing up to the given end state. It returns a stint starting at
    ''' aCurrentElapsedTime and ending at the summed lap times, which is how laps with degradation
    ''' change the stint's end.
    ''' </summary>
    Private Function BuildEstimatedStintObjectForCurrentStint(aStateAtEndOfCurrentStint As RaceFinishEstimationCalculations.StintLength, aNumberOfLapsAlreadyCompleted As Integer, anEstimatedLapTime As Double, aCurrentElapsedTime As Double, aStateAtEndOfCurrentLap As RaceFinishEstimationCalculations.EndOfStintState, anEstimatedLapTimeDegradation As Double, aNumberOfLapsCompletedInCurrentStint As Integer, aMostRecentSFCrossingTime As Double, anInLapRatio As Double, anOutLapRatio As Double, isLastStint As Boolean, aCarStatus As Definitions.Enums.eCarStatus) As EstimatedStint
        Dim aElapsedTime As Double = aMostRecentSFCrossingTime

        ' The base pace is lowered by half of the stint's lap count times the degradation, and
        ' each lap then adds the degradation once for every lap already driven in the stint.
        ' Example: a stint of 20 laps, 0.1 s degradation and a 100 s estimate give a 99 s
        ' base. The fifth lap of a fresh stint is then 99 + 4 × 0.1 = 99.4 s.
        Dim aRunningAveragePace As Double = anEstimatedLapTime - ((aNumberOfLapsCompletedInCurrentStint + aStateAtEndOfCurrentStint.NumberOfLaps - aNumberOfLapsAlreadyCompleted) / 2 * anEstimatedLapTimeDegradation)

        Dim aEstimatedLapsInStint As New List(Of EstimatedLap)
        ' In the pit lane the lap under way is the in lap. It is recorded ending at the stint's
        ' end time, and the loop then covers one lap fewer.
        If aCarStatus = Definitions.Enums.eCarStatus.InPits Then
            aEstimatedLapsInStint.Add(New EstimatedLap(aNumberOfLapsAlreadyCompleted + 1, aNumberOfLapsCompletedInCurrentStint + 1, aStateAtEndOfCurrentStint.Time, anEstimatedLapTime * anInLapRatio))
            aNumberOfLapsAlreadyCompleted += 1
        End If

        ' One pass per lap still to run. Example: an end state at total lap 40 with 35 laps
        ' completed produces laps 36 to 40.
        For i = 0 To aStateAtEndOfCurrentStint.NumberOfLaps - aNumberOfLapsAlreadyCompleted - 1
            Dim aNewLapTime As Double = aRunningAveragePace + ((aNumberOfLapsCompletedInCurrentStint + i) * anEstimatedLapTimeDegradation)
            ' On a fresh stint the first projected lap is the out lap at its ratio. The stint's
            ' start time then becomes the crossing time instead of the current time.
            If aNumberOfLapsCompletedInCurrentStint = 0 AndAlso i = 0 Then
                aNewLapTime = aRunningAveragePace * anOutLapRatio
                aCurrentElapsedTime = aElapsedTime
            End If
            ' Only the final lap of a stint followed by a pit stop is an in lap; the stint that
            ' ends the race keeps a full last lap.
            Dim aLapTimeMultipler As Double = If(i = aStateAtEndOfCurrentStint.NumberOfLaps - aNumberOfLapsAlreadyCompleted - 1 AndAlso (Not isLastStint), anInLapRatio, 1)
            aElapsedTime += aNewLapTime * aLapTimeMultipler
            aEstimatedLapsInStint.Add(New EstimatedLap(aNumberOfLapsAlreadyCompleted + 1 + i, aNumberOfLapsCompletedInCurrentStint + 1 + i, aElapsedTime, aNewLapTime * aLapTimeMultipler))
        Next

        Return New EstimatedStint(aCurrentElapsedTime, aElapsedTime, aStateAtEndOfCurrentStint.NumberOfLaps - aNumberOfLapsAlreadyCompleted, aEstimatedLapsInStint)
    End Function

    ''' <summary>
    ''' Entry point for one car's projection. It resolves lap time, degradation, refuel rate and
    ''' full stint length, and returns Nothing when any required value is unknown. With enforced
    ''' stops it shortens the full stint one lap at a time until the projection holds enough stops.
    ''' Exceptions are logged and answered with Nothing.
    ''' </summary>
    Public Function PerformCalculation(aRaceFinishTime As Double, officialRaceFinishTime As Double, aRaceProjectionSettingsContainer As RaceProjectionSettingsContainer, anAverageLaptime As Double, aCarID As String, aCategoryId As String, aNumberOfGreenLapsInLongestStint As Integer, aNumberOfYellowLapsInLongestStint As Integer, aMostRecentSFCrossingTime As Double, aCurrentElapsedTime As Double, aNumberOfLapsCompleted As Integer, aNumberOfLapsCompletedInCurrentStint As Integer, aStartTimeOfCurrentStint As Double, anAveragePitStopTime As Double, aNumberOfStopsSoFar As Integer, anEnforcedNumberOfStopsEnabled As Boolean, anEnforcedNumberOfStops As Integer, aCarStatus As Definitions.Enums.eCarStatus, aLastPitInSessionTime As Double) As BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.EstimatedRace
        If aRaceProjectionSettingsContainer Is Nothing Then
            Return Nothing
        End If
        Try
            ' Double.MaxValue means the car has not been timed across the line yet, so there is
            ' nothing to project from.
            If aMostRecentSFCrossingTime = Double.MaxValue OrElse aCurrentElapsedTime = Double.MaxValue Then
                Return Nothing
            End If

            If (aRaceFinishTime = Double.MaxValue) Then
                Return Nothing
            End If

            Dim anEstimatedLaptime As Double = GetEstimatedLapTime(aRaceProjectionSettingsContainer.UserEnteredAverageLapTimes, aCarID, aCategoryId, anAverageLaptime)
            If anEstimatedLaptime = Double.MaxValue Then
                Return Nothing
            End If

            Dim anEstimatedLaptimeDegradation As Double = GetEstimatedLapTimeDegradation(aRaceProjectionSettingsContainer.LapTimeDegradation, aCarID, aCategoryId)
            ' Unknown degradation is treated as none, so laps stay flat rather than the projection
            ' failing.
            If anEstimatedLaptimeDegradation = Double.MaxValue Then
                anEstimatedLaptimeDegradation = 0
            End If

            Dim aRefuelRate As Double = GetRefuelRate(aRaceProjectionSettingsContainer.UserEnteredRefuelRate, aCarID, aCategoryId, aRaceProjectionSettingsContainer.DefaultRefuelRate)
            If aRefuelRate = Double.MaxValue Then
                ' An unknown refuel rate falls back to 1 so the Calculated pit mode can still give
                ' a result.
                aRefuelRate = 1
            End If

            Dim aFullStintLength As StintLength = GetFullStintLength(aRaceProjectionSettingsContainer.StintLengthLimit, anEstimatedLaptime, aRaceProjectionSettingsContainer.MaxStintLengthTime, aRaceProjectionSettingsContainer.UserEnteredStintLengths, aCarID, aCategoryId, aNumberOfGreenLapsInLongestStint, aNumberOfYellowLapsInLongestStint, aRaceProjectionSettingsContainer.YellowFlagFuelConsumptionScalingFactor, aRaceProjectionSettingsContainer.InLapRatio, aRaceProjectionSettingsContainer.OutLapRatio)
            If aFullStintLength Is Nothing Then
                Return Nothing
            ElseIf aFullStintLength.NumberOfLaps < 0 OrElse aFullStintLength.Time < 0 Then
                Return Nothing 'The estimation is not possible if we don't know the full stint length yet or the time is negative
            End If
            If Not anEnforcedNumberOfStopsEnabled Then
                ' Without an enforced stop count the first projection is final. The number of
                ' stops so far is passed on as the current stint index used to number pit stops.
                Return PerformCalculation(aRaceFinishTime, officialRaceFinishTime, aRaceProjectionSettingsContainer, aMostRecentSFCrossingTime, aCurrentElapsedTime, aNumberOfLapsCompleted, aNumberOfLapsCompletedInCurrentStint, aStartTimeOfCurrentStint, New PitStopTimeCalculationSettings(aRaceProjectionSettingsContainer.PitStopLengthMode, anAveragePitStopTime, aRaceProjectionSettingsContainer.ManuallyEnteredPitStopTime, aRefuelRate, aRaceProjectionSettingsContainer.PitLaneTime, aRaceProjectionSettingsContainer.TimeForTyreChange, aRaceProjectionSettingsContainer.FuelTyresInParallel), anEstimatedLaptime, aFullStintLength, aNumberOfStopsSoFar, anEstimatedLaptimeDegradation, aCarStatus, aLastPitInSessionTime)
            End If

            Dim aResult As EstimatedRace = PerformCalculation(aRaceFinishTime, officialRaceFinishTime, aRaceProjectionSettingsContainer, aMostRecentSFCrossingTime, aCurrentElapsedTime, aNumberOfLapsCompleted, aNumberOfLapsCompletedInCurrentStint, aStartTimeOfCurrentStint, New PitStopTimeCalculationSettings(aRaceProjectionSettingsContainer.PitStopLengthMode, anAveragePitStopTime, aRaceProjectionSettingsContainer.ManuallyEnteredPitStopTime, aRefuelRate, aRaceProjectionSettingsContainer.PitLaneTime, aRaceProjectionSettingsContainer.TimeForTyreChange, aRaceProjectionSettingsContainer.FuelTyresInParallel), anEstimatedLaptime, aFullStintLength, aNumberOfStopsSoFar, anEstimatedLaptimeDegradation, aCarStatus, aLastPitInSessionTime)
            If aResult Is Nothing Then
                Return Nothing
            End If
            ' Example: a 30-lap full stint gives 2 remaining stops with none made so far, but 3
            ' are enforced. The plan is recalculated with 29 laps, then 28 and so on, until at
            ' least 3 stops appear or no laps are left.
            Do While aResult.EstimatedNumberOfPitStopsRemaining + aNumberOfStopsSoFar < anEnforcedNumberOfStops
                Dim aLastStint As EstimatedStint = aResult.EstimatedStints.Last()
                Dim aLastStintLength As Integer = aLastStint.NumberOfLaps
                Dim aStintLength As Integer = aFullStintLength.NumberOfLaps - aLastStintLength
                Dim aSameLengthStintsRemaining = aResult.EstimatedStints.Where(Function(x) x.NumberOfLaps = aFullStintLength.NumberOfLaps).Count()
                Dim aLapsPerStint As Integer = 1
                If aLapsPerStint <= 0 Then
                    aLapsPerStint = 1
                End If
                Dim aNewStintLengthInLaps As Integer = aFullStintLength.NumberOfLaps - aLapsPerStint
                ' Same duration formula as GetFullStintLength, so the shortened stint keeps the
                ' in-lap and out-lap reductions.
                Dim aNewStintLengthInSecs As Double = (aNewStintLengthInLaps * anEstimatedLaptime) - (anEstimatedLaptime * (1 - aRaceProjectionSettingsContainer.InLapRatio)) - (anEstimatedLaptime * (1 - aRaceProjectionSettingsContainer.OutLapRatio))
                aFullStintLength = New StintLength(aNewStintLengthInSecs, aNewStintLengthInLaps)
                ' At zero laps the loop stops and returns the latest plan, even if it still has
                ' fewer stops than enforced.
                If aFullStintLength.NumberOfLaps = 0 Then
                    Return aResult
                Else
                    aResult = PerformCalculation(aRaceFinishTime, officialRaceFinishTime, aRaceProjectionSettingsContainer, aMostRecentSFCrossingTime, aCurrentElapsedTime, aNumberOfLapsCompleted, aNumberOfLapsCompletedInCurrentStint, aStartTimeOfCurrentStint, New PitStopTimeCalculationSettings(aRaceProjectionSettingsContainer.PitStopLengthMode, anAveragePitStopTime, aRaceProjectionSettingsContainer.ManuallyEnteredPitStopTime, aRefuelRate, aRaceProjectionSettingsContainer.PitLaneTime, aRaceProjectionSettingsContainer.TimeForTyreChange, aRaceProjectionSettingsContainer.FuelTyresInParallel), anEstimatedLaptime, aFullStintLength, aNumberOfStopsSoFar, anEstimatedLaptimeDegradation, aCarStatus, aLastPitInSessionTime)
                End If
            Loop

            Return aResult
        Catch ex As Exception
            logger.Warn(ex, "{D27C6F95-52BE-411E-9B4E-0EA130F8189B}", "Error computing estimated race")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a race-ending outcome to eRaceEndMode. NotFinished has no end mode and throws, so this
    ''' is called only after a finish has been detected.
    ''' </summary>
    Private Function GetRaceEndModeFromRaceFinishMode(aRaceFinishMode As eRaceFinishMode) As eRaceEndMode
        If aRaceFinishMode = eRaceFinishMode.DistanceLimited Then
            Return eRaceEndMode.Distance
        ElseIf aRaceFinishMode = eRaceFinishMode.TimeLimited Then
            Return eRaceEndMode.Duration
        Else
            Throw New InvalidOperationException("Cannot get eRaceEndMode for non race ending eRaceFinishMode")
        End If
    End Function

    ''' <summary>
    ''' Walks the race from the current moment in up to three phases: the lap under way, the rest of
    ''' the current stint, then repeated pit stops and full stints. The first phase that reaches the
    ''' race limit is trimmed and the result returned. Nothing is returned when the finish is
    ''' already behind the car, when a pit stop time is unknown, when the stint guard trips, or on
    ''' any exception.
    ''' </summary>
    Private Function PerformCalculation(aRaceFinishTime As Double, officialRaceFinishTime As Double, aRaceProjectionSettingsContainer As RaceProjectionSettingsContainer, aMostRecentSFCrossingTime As Double, aCurrentElapsedTime As Double, aNumberOfLapsCompleted As Integer, aNumberOfLapsCompletedInCurrentStint As Integer, aStartTimeOfCurrentStint As Double, aPitStopTimeCalculationSettings As PitStopTimeCalculationSettings, estimatedLapTime As Double, fullStintLength As StintLength, aCurrentStintIndex As Integer, aEstimatedLapTimeDegradation As Double, aCarStatus As Definitions.Enums.eCarStatus, aLastPitInSessionTime As Double) As BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.EstimatedRace
        Dim aStateAtEndOfCurrentStint As EndOfStintState = Nothing
        Try
            ' Example: with 100 s laps, a crossing at 750 s and a current time of 1000 s are 250 s
            ' apart, more than two laps. The crossing is moved to 1000 s and the car is treated as
            ' about to cross.
            If aCurrentElapsedTime - aMostRecentSFCrossingTime > (2 * estimatedLapTime) Then
                'Then the time is the current-leader-time. If we have not recently detected that the car has crossed the SF-line, then the best we can do it to pretend it is just about to.
                aMostRecentSFCrossingTime = aCurrentElapsedTime
            End If

            'Step 1 - Remember the number of laps completed
            Dim numberOfLapsCompleted As Integer = aNumberOfLapsCompleted
            ' Set when the end of the current stint is pushed one lap later instead of pitting. It
            ' is passed to the trim and reported in the result.
            Dim hasOneLapBeenAdded As Boolean = False

            'Step 2 - Work out the end of the current lap
            Dim timeAtEndOfCurrentLap As Double = aMostRecentSFCrossingTime + estimatedLapTime
            ' In the pit lane the lap is taken to end at the pit-in moment rather than one lap
            ' after the last crossing.
            If aCarStatus = Definitions.Enums.eCarStatus.InPits Then
                timeAtEndOfCurrentLap = aLastPitInSessionTime
                If aMostRecentSFCrossingTime > aLastPitInSessionTime Then
                    'then the most recently detected start finish crossing in the pitlane is more recent than the detection of the pit-in and therefore does not indicate the end of the current lap. We should exclude this lap.
                    aNumberOfLapsCompleted -= 1
                    aNumberOfLapsCompletedInCurrentStint -= 1
                End If
            End If

            ' A stint that started after the last crossing means the car is on its out lap. That
            ' lap ends one out-lap fraction after the stint start.
            If aStartTimeOfCurrentStint > aMostRecentSFCrossingTime Then
                'This is the case when we are pitting on the out lap and enter the stopped state prior to crossing the finish line on the out lap.
                timeAtEndOfCurrentLap = aStartTimeOfCurrentStint + (estimatedLapTime * aRaceProjectionSettingsContainer.OutLapRatio)
            End If

            ' State once the current lap is complete: both the race and stint lap counts include
            ' it.
            Dim aStateAtEndOfCurrentLap As New EndOfStintState(timeAtEndOfCurrentLap, aNumberOfLapsCompleted + 1, aNumberOfLapsCompletedInCurrentStint + 1)

            'Step 3 - Check if the race finishes in the current lap
            Dim raceFinishMode As eRaceFinishMode = IsRaceFinished(aStateAtEndOfCurrentLap, aRaceFinishTime, aRaceProjectionSettingsContainer.NumberOfLapsInSession, aRaceProjectionSettingsContainer.RaceLengthMode)
            ' The race ends within the lap under way, so the whole projection is that single lap.
            If raceFinishMode <> eRaceFinishMode.NotFinished Then
                ' A finish time earlier than the last crossing means the finish has already passed
                ' for this car.
                If aRaceFinishTime < aMostRecentSFCrossingTime Then
                    Return Nothing
                End If

                Dim estLap = New EstimatedLap(aNumberOfLapsCompleted + 1, aNumberOfLapsCompletedInCurrentStint + 1, aStateAtEndOfCurrentLap.Time, estimatedLapTime)
                Dim estStint = New EstimatedStint(aCurrentElapsedTime, aStateAtEndOfCurrentLap.Time, 1, New List(Of EstimatedLap) From {estLap})

                If aRaceProjectionSettingsContainer.RaceLengthMode = eRaceLengthMode.DistanceAndTimeLimited Then
                    ' In combined mode the end reason is chosen by comparing the end time with the
                    ' session length. CInt rounds both values to whole seconds first.
                    raceFinishMode = GetRaceFinishMode(CInt(estStint.EndTime), CInt(aRaceProjectionSettingsContainer.SessionLength))
                End If

                ' numberOfLapsCompleted was stored before the pit-lane adjustment, so the reported
                ' count is the one the caller supplied.
                Dim theResult As New EstimatedRace({estStint}.ToList(), numberOfLapsCompleted, fullStintLength.NumberOfLaps, estimatedLapTime, GetRaceEndModeFromRaceFinishMode(raceFinishMode), hasOneLapBeenAdded)
                Return theResult
            End If

            'Step 4 - Work out end of current stint
            If aCarStatus = Definitions.Enums.eCarStatus.InPits Then
                'In the pit lane the current stint ends with the current lap
                aStateAtEndOfCurrentStint = aStateAtEndOfCurrentLap
            End If
            Select Case aRaceProjectionSettingsContainer.StintLengthLimit
                Case eStintLengthLimit.LapLimited
                    'Find the number of laps left for the full stint
                    Dim lapsLeft As Integer = fullStintLength.NumberOfLaps - (aNumberOfLapsCompletedInCurrentStint + 1)
                    If lapsLeft < 0 Then
                        'So we don't accidentally target a lap that we have already completed.
                        lapsLeft = 0
                    End If
                    ' In the pit lane the stint has already been set to end with the current lap.
                    If aCarStatus <> Definitions.Enums.eCarStatus.InPits Then
                        aStateAtEndOfCurrentStint = New EndOfStintState(aStateAtEndOfCurrentLap.Time + (lapsLeft * estimatedLapTime) - (estimatedLapTime * (1 - aRaceProjectionSettingsContainer.InLapRatio)), aStateAtEndOfCurrentLap.TotalNumberOfLaps + lapsLeft, aStateAtEndOfCurrentLap.StintNumberOfLaps + lapsLeft)
                    End If

                    ' Length of the stop that would follow this stint, needed to see whether that
                    ' stop would run past the finish.
                    Dim aPitStopTime = GetEstimatedPitstopTime(New EstimatedPitStopCalculationParameters(aPitStopTimeCalculationSettings, aCurrentStintIndex, aStateAtEndOfCurrentStint.StintNumberOfLaps, aStateAtEndOfCurrentStint.Time, aRaceFinishTime, officialRaceFinishTime))
                    'Step 5. Check if when we pit, it is close to the finish time. If it is, skip the extra pit stop by adding an extra lap in the current stint and end the race after the lap has completed.
                    If aStateAtEndOfCurrentStint.Time < aRaceFinishTime AndAlso aStateAtEndOfCurrentStint.Time + aPitStopTime > aRaceFinishTime Then
                        hasOneLapBeenAdded = True

                        lapsLeft += 1

                        ' Rebuilt from the current lap, so in the pit lane this replaces the state
                        ' that ended with the current lap.
                        aStateAtEndOfCurrentStint = New EndOfStintState(aStateAtEndOfCurrentLap.Time + (lapsLeft * estimatedLapTime) - (estimatedLapTime * (1 - aRaceProjectionSettingsContainer.InLapRatio)), aStateAtEndOfCurrentLap.TotalNumberOfLaps + lapsLeft, aStateAtEndOfCurrentLap.StintNumberOfLaps + lapsLeft)
                    End If
                Case eStintLengthLimit.TimeLimited
                    'Find the number of full laps left for the full stint
                    Dim lapsLeft As Integer = CInt(Math.Floor((aRaceProjectionSettingsContainer.MaxStintLengthTime - (timeAtEndOfCurrentLap - aStartTimeOfCurrentStint)) / estimatedLapTime))
                    If lapsLeft < 0 Then
                        'So we don't accidentally target a lap that we have already completed.
                        lapsLeft = 0
                    End If
                    If aCarStatus <> Definitions.Enums.eCarStatus.InPits Then
                        aStateAtEndOfCurrentStint = New EndOfStintState(aStateAtEndOfCurrentLap.Time + (lapsLeft * estimatedLapTime) - (estimatedLapTime * (1 - aRaceProjectionSettingsContainer.InLapRatio)), aStateAtEndOfCurrentLap.TotalNumberOfLaps + lapsLeft, aStateAtEndOfCurrentLap.StintNumberOfLaps + lapsLeft)
                    End If

                    'Step 5. If the stint ends between the official finish time and the race finish time, add a lap to this stint instead of pitting.
                    If aStateAtEndOfCurrentStint.Time < aRaceFinishTime AndAlso aStateAtEndOfCurrentStint.Time > officialRaceFinishTime Then
                        hasOneLapBeenAdded = True

                        lapsLeft += 1

                        aStateAtEndOfCurrentStint = New EndOfStintState(aStateAtEndOfCurrentLap.Time + (lapsLeft * estimatedLapTime) - (estimatedLapTime * (1 - aRaceProjectionSettingsContainer.InLapRatio)), aStateAtEndOfCurrentLap.TotalNumberOfLaps + lapsLeft, aStateAtEndOfCurrentLap.StintNumberOfLaps + lapsLeft)
                    End If

                Case Else
                    Throw New NotImplementedException("Unknown eStintLengthLimit")
            End Select

            ' The current stint, with any added lap, is tested against the race limit before any
            ' pit stop is planned.
            raceFinishMode = IsRaceFinished(aStateAtEndOfCurrentStint, aRaceFinishTime, aRaceProjectionSettingsContainer.NumberOfLapsInSession, aRaceProjectionSettingsContainer.RaceLengthMode)
            If raceFinishMode <> eRaceFinishMode.NotFinished Then
                'The end of the current stint is after the end of the race, so the current stint is trimmed to the finish.
                Dim TrimmedStints = TrimFinalStint(Nothing, aStateAtEndOfCurrentStint, aRaceFinishTime, officialRaceFinishTime, aRaceProjectionSettingsContainer.NumberOfLapsInSession, aRaceProjectionSettingsContainer.RaceLengthMode, estimatedLapTime, Double.MaxValue, Nothing, hasOneLapBeenAdded, aRaceProjectionSettingsContainer.InLapRatio)
                ' Passed as the final stint, so its last lap is a full lap and not an in lap. The
                ' later of crossing and stint start is where the lap count resumes.
                Dim estStint = BuildEstimatedStintObjectForCurrentStint(TrimmedStints.StintLength, aNumberOfLapsCompleted, estimatedLapTime, aCurrentElapsedTime, aStateAtEndOfCurrentLap, aEstimatedLapTimeDegradation, aNumberOfLapsCompletedInCurrentStint, Math.Max(aMostRecentSFCrossingTime, aStartTimeOfCurrentStint), aRaceProjectionSettingsContainer.InLapRatio, aRaceProjectionSettingsContainer.OutLapRatio, True, aCarStatus)

                If aRaceProjectionSettingsContainer.RaceLengthMode = eRaceLengthMode.DistanceAndTimeLimited Then
                    raceFinishMode = GetRaceFinishMode(CInt(estStint.EndTime), CInt(aRaceProjectionSettingsContainer.SessionLength))
                End If
                Dim theResult As New EstimatedRace({estStint}.ToList(), numberOfLapsCompleted, fullStintLength.NumberOfLaps, estimatedLapTime, GetRaceEndModeFromRaceFinishMode(raceFinishMode), hasOneLapBeenAdded)
                Return theResult
            End If

            'Step 6 - Make a new stint - Build the list of stints with a complete Stint but without Pit-in and Pit-out logic.
            Dim EstimatedStints As New List(Of EstimatedStint)
            EstimatedStints.Add(BuildEstimatedStintObjectForCurrentStint(New StintLength(aStateAtEndOfCurrentStint.Time, aStateAtEndOfCurrentStint.TotalNumberOfLaps), aNumberOfLapsCompleted, estimatedLapTime, aCurrentElapsedTime, aStateAtEndOfCurrentLap, aEstimatedLapTimeDegradation, aNumberOfLapsCompletedInCurrentStint, Math.Max(aMostRecentSFCrossingTime, aStartTimeOfCurrentStint), aRaceProjectionSettingsContainer.InLapRatio, aRaceProjectionSettingsContainer.OutLapRatio, False, aCarStatus))
            If aEstimatedLapTimeDegradation <> 0 Then
                'we need to redo this calculation because the time estimation has the degrade in it
                aStateAtEndOfCurrentStint.Time = EstimatedStints(0).EndTime
            End If

            'Step 7 - Find the end of the stint
            Dim isLastStint As Boolean = False
            ' A copy, so the loop's moving state never changes the end state used for the first
            ' stint.
            Dim aCurrentResult = aStateAtEndOfCurrentStint.Clone()
            Do While Not isLastStint
                ' Stops are numbered from the caller's current stint index, plus one for each
                ' stint added after the current one.
                Dim timeToPitMinusStintLength As Double = GetEstimatedPitstopTime(New EstimatedPitStopCalculationParameters(aPitStopTimeCalculationSettings, aCurrentStintIndex + (EstimatedStints.Count - 1), aCurrentResult.StintNumberOfLaps, aCurrentResult.Time, aRaceFinishTime, officialRaceFinishTime))
                If timeToPitMinusStintLength = Double.MaxValue Then
                    ' An unknown stop time, for example in VLN mode before a definition is set or
                    ' before the session time is known, makes the whole projection impossible.
                    Return Nothing
                End If

                ' Despite its name, this is the moment the next stint starts: the end of the
                ' previous stint plus the stop.
                Dim pitStartTime As Double = aCurrentResult.Time + timeToPitMinusStintLength
                ' When the car has been stationary longer than the estimated stop, the next stint
                ' cannot start before the current time.
                If aCarStatus = Definitions.Enums.eCarStatus.InPits AndAlso aCurrentElapsedTime > pitStartTime Then
                    'We entered the pit later than we normally expect.
                    'We now need to project that the current time is the start time of the current pit stop
                    pitStartTime = aCurrentElapsedTime

                End If

                Dim pitInStateAtStartOfStint As New StintLength(pitStartTime, aCurrentResult.TotalNumberOfLaps)

                ' A full-length stint placed after the stop. It is only kept whole if it does not
                ' reach the race limit.
                Dim aCurrentSpeculativeStintStateEnd As New EndOfStintState(pitInStateAtStartOfStint.Time + fullStintLength.Time, pitInStateAtStartOfStint.NumberOfLaps + fullStintLength.NumberOfLaps, fullStintLength.NumberOfLaps)

                raceFinishMode = IsRaceFinished(aCurrentSpeculativeStintStateEnd, aRaceFinishTime, aRaceProjectionSettingsContainer.NumberOfLapsInSession, aRaceProjectionSettingsContainer.RaceLengthMode)
                If raceFinishMode <> eRaceFinishMode.NotFinished Then
                    ' The stint that reaches the limit is trimmed. Passing its start state and the
                    ' stop length lets Calculated mode shorten the final stop for the smaller fuel
                    ' load.
                    Dim TrimmedStints = TrimFinalStint(pitInStateAtStartOfStint, aCurrentSpeculativeStintStateEnd, aRaceFinishTime, officialRaceFinishTime, aRaceProjectionSettingsContainer.NumberOfLapsInSession, aRaceProjectionSettingsContainer.RaceLengthMode, estimatedLapTime, timeToPitMinusStintLength, aPitStopTimeCalculationSettings, False, aRaceProjectionSettingsContainer.InLapRatio)
                    ' Built from the trim's start state, which may have been moved earlier by the
                    ' fuel correction.
                    EstimatedStints.Add(GetStintObject(TrimmedStints.StintStartState, TrimmedStints.StintLength, estimatedLapTime, aRaceProjectionSettingsContainer.InLapRatio, aRaceProjectionSettingsContainer.OutLapRatio, True))
                    If aRaceProjectionSettingsContainer.RaceLengthMode = eRaceLengthMode.DistanceAndTimeLimited Then
                        raceFinishMode = GetRaceFinishMode(CInt(EstimatedStints.Last().EndTime), CInt(aRaceProjectionSettingsContainer.SessionLength))
                    End If
                    Dim theResult As New EstimatedRace(EstimatedStints, numberOfLapsCompleted, fullStintLength.NumberOfLaps, estimatedLapTime, GetRaceEndModeFromRaceFinishMode(raceFinishMode), hasOneLapBeenAdded)
                    Return theResult
                End If
                ' The stint does not end the race, so it is added at full length and is followed
                ' by an in lap and another stop.
                EstimatedStints.Add(GetStintObject(pitInStateAtStartOfStint, New StintLength(aCurrentSpeculativeStintStateEnd.Time, aCurrentSpeculativeStintStateEnd.TotalNumberOfLaps), estimatedLapTime, aRaceProjectionSettingsContainer.InLapRatio, aRaceProjectionSettingsContainer.OutLapRatio, False))
                ' A copy, so the next pass measures from this stint's end without aliasing the
                ' state just used.
                aCurrentResult = aCurrentSpeculativeStintStateEnd.Clone()

                ' Guard against a stint that never moves the race forward, such as a zero-length
                ' full stint. After logging, the loop exits and the method falls through to
                ' returning Nothing.
                If (EstimatedStints.Count > 1000) Then
                    isLastStint = True
                    logger.WarnExt("{9C15974A-66AF-4763-BA1C-17D2EA2CAC90}", $"Estimated race calculation stuck in while loop after {EstimatedStints.Count} iterations with inputs: {aRaceFinishTime} {aRaceProjectionSettingsContainer.NumberOfLapsInSession} {aRaceProjectionSettingsContainer.RaceLengthMode} {aRaceProjectionSettingsContainer.StintLengthLimit} {aRaceProjectionSettingsContainer.MaxStintLengthTime} {aRaceProjectionSettingsContainer.InLapRatio}  {aMostRecentSFCrossingTime} {aCurrentElapsedTime} {aNumberOfLapsCompleted} {aNumberOfLapsCompletedInCurrentStint} {aStartTimeOfCurrentStint} {aPitStopTimeCalculationSettings.AveragePitStopTime} {aPitStopTimeCalculationSettings.ManuallyEnteredPitStopTime} {aPitStopTimeCalculationSettings.PitStopLengthMode} {estimatedLapTime} {fullStintLength.NumberOfLaps} {fullStintLength.Time} {aCurrentStintIndex} {aEstimatedLapTimeDegradation}")
                End If
            Loop

        Catch ex As Exception
            logger.Warn(ex, "{53783060-621D-4A83-B7C9-CB37B46184D5}", "Error computing estimated race")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Used only in combined mode once the end time is known. Ending before the session length
    ''' means the lap limit ended the race, otherwise the time limit did.
    ''' </summary>
    Private Function GetRaceFinishMode(endTime As Integer, sessionLength As Integer) As eRaceFinishMode
        If endTime < sessionLength Then
            Return eRaceFinishMode.DistanceLimited
        Else
            Return eRaceFinishMode.TimeLimited
        End If
    End Function

    ''' <summary>
    ''' Builds evenly paced laps for a stint between two absolute states. The first lap is an out
    ''' lap, the last is an in lap unless this stint ends the race, and the others are full laps.
    ''' Example: three 100 s laps with ratios 0.8 and 0.9 give 80, 100 and 90 s.
    ''' </summary>
    Private Function GetStintObject(aStintStartState As StintLength, aStintEndState As StintLength, anEstimatedLapTime As Double, inLapRatio As Double, outLapRatio As Double, isLastStint As Boolean) As EstimatedStint
        Dim EstimatedLaps As New List(Of EstimatedLap)
        Dim elapsedTime = aStintStartState.Time
        For i = 0 To aStintEndState.NumberOfLaps - aStintStartState.NumberOfLaps - 1
            Dim LapTimeMultiplier As Double = outLapRatio
            ' The in-lap test comes first, so a one-lap stint that is followed by a stop gets the
            ' in-lap ratio and not the out-lap ratio.
            If i = aStintEndState.NumberOfLaps - aStintStartState.NumberOfLaps - 1 AndAlso Not isLastStint Then
                LapTimeMultiplier = inLapRatio
            ElseIf i > 0 Then
                LapTimeMultiplier = 1
            End If
            elapsedTime += anEstimatedLapTime * LapTimeMultiplier
            EstimatedLaps.Add(New EstimatedLap(aStintStartState.NumberOfLaps + i + 1, i + 1, elapsedTime, anEstimatedLapTime * LapTimeMultiplier))
        Next
        ' The stint's end comes from the given end state, not from the summed lap times, so the
        ' two can differ.
        Return New EstimatedStint(aStintStartState.Time, aStintEndState.Time, aStintEndState.NumberOfLaps - aStintStartState.NumberOfLaps, EstimatedLaps)
    End Function

    ''' <summary>
    ''' Create an alternative estimate for the remaining part of a race: the current lap, a partial stint and then full length stints
    ''' </summary>
    ''' <param name="aEstimate">This is the estimate for all the remaining part of the race and will be adjusted to fit the required laptime profile</param>
    ''' <param name="aAvgPitStopTime">The pitstop time for this race</param>
    ''' <param name="aEstimatedNumberOfLapsInMaxStint">The maximum length of stint we can take</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAlternateEstimatedRace(aEstimate As EstimatedRace, officialRaceLength As Double, aAvgPitStopTime As Double, aEstimatedNumberOfLapsInMaxStint As Integer,
                                              aRaceProjectionSettingsContainer As RaceProjectionSettingsContainer, anAverageLapTime As Double, aCarId As String,
                                              aCategoryId As String, aNumberOfLapsCompletedInCurrentStint As Integer, aCurrentStintIndex As Integer, aLastStartFinishTime As Double) As EstimatedRace
        ' Rebuilds an existing estimate in the form current lap, then one partial stint, then full
        ' stints of the maximum length. The remaining lap count and the first stint's timing come
        ' from the estimate, and everything else is recalculated. Invalid input returns the
        ' estimate unchanged, or an empty EstimatedRace, and exceptions are logged.
        Try
            If aEstimate.EstimatedStints Is Nothing OrElse aEstimate.EstimatedStints.Count = 0 Then
                Return aEstimate ' There are no estimated stint in the list so return it unchanged
            ElseIf aEstimate.EstimatedStints.Count = 1 Then
                ' A single stint holds no stops to redistribute, so a copy is returned.
                Return aEstimate.Clone 'There is only one estimated Stint in the list and it is most likely the current one
            End If

            'Step 1 Get the overall time of the remaining race and exit if too short
            Dim aRaceLength As Double = aEstimate.EstimatedStints.Last.EndTime - aEstimate.EstimatedStints.First.StartTime
            If aRaceLength <= 0 Then
                Return New EstimatedRace
            End If

            'Step 2 get the estimated number of laps for a full length stint and exit if too short
            If aEstimatedNumberOfLapsInMaxStint = Integer.MaxValue OrElse aEstimatedNumberOfLapsInMaxStint <= 0 Then
                Return New EstimatedRace
            End If

            Dim aRefuleRate As Double = GetRefuelRate(aRaceProjectionSettingsContainer.UserEnteredRefuelRate, aCarId, aCategoryId, aRaceProjectionSettingsContainer.DefaultRefuelRate)
            If aRefuleRate = Double.MaxValue Then
                aRefuleRate = 1
            End If
            Dim aPitStopTimeCalculationSettings As New PitStopTimeCalculationSettings(aRaceProjectionSettingsContainer.PitStopLengthMode, aAvgPitStopTime, aRaceProjectionSettingsContainer.ManuallyEnteredPitStopTime, aRefuleRate, aRaceProjectionSettingsContainer.PitLaneTime, aRaceProjectionSettingsContainer.TimeForTyreChange, aRaceProjectionSettingsContainer.FuelTyresInParallel)
            'Step 3 declare some temp variables
            Dim aNewEstimatedStints As New List(Of EstimatedStint)
            Dim previousStartFinishTime As Double = aLastStartFinishTime

            'Step 4 get the estimated laptime, exit if required lap time not yet generated
            Dim aLapTime As Double = GetEstimatedLapTime(aRaceProjectionSettingsContainer.UserEnteredAverageLapTimes, aCarId, aCategoryId, anAverageLapTime)
            ' A zero lap time is rejected as well, since lap fractions are divided by it later.
            If aLapTime = Double.MaxValue OrElse aLapTime = 0 Then
                Return aEstimate
            End If

            'Step 5 get the previous lap numbers
            Dim aPrevLapNumber As Integer
            Dim aPrevStintLapNumber As Integer
            ' Lap numbering resumes one below the first projected lap. −1 marks that the first
            ' stint has no laps to number from.
            If aEstimate.EstimatedStints.First.EstimatedLaps.Count > 0 Then
                aPrevLapNumber = aEstimate.EstimatedStints.First.EstimatedLaps.First.LapNumber - 1
                aPrevStintLapNumber = aEstimate.EstimatedStints.First.EstimatedLaps.First.StintLapNumber - 1
            Else
                aPrevLapNumber = -1
                aPrevStintLapNumber = -1
            End If

            'Step 6 calculate how many full length stints we can do and the length of the partial stint
            Dim aTotalRaceLength As Integer = aEstimate.EstimatedNumberOfLapsRemaining
            ' Example: 95 laps left with a 30-lap maximum give 3 full stints and a 5-lap partial
            ' stint.
            Dim aNumberOfStintsWithEvenLaptimes As Integer = aTotalRaceLength \ aEstimatedNumberOfLapsInMaxStint
            Dim aLastStintLengthInLaps As Integer = aTotalRaceLength - (aNumberOfStintsWithEvenLaptimes * aEstimatedNumberOfLapsInMaxStint)
            ' Duration of one full stint with a reduced in lap and out lap. Example: 30 laps of
            ' 100 s with ratios 0.9 and 0.8 take 2970 s.
            Dim aLastBitOfStintTime = aEstimatedNumberOfLapsInMaxStint * aLapTime - (aLapTime * (1 - aRaceProjectionSettingsContainer.InLapRatio)) - (aLapTime * (1 - aRaceProjectionSettingsContainer.OutLapRatio))
            If aLastStintLengthInLaps = 0 Then
                'The remaining laps divide exactly into full stints, so one full stint is used as the partial stint.
                aNumberOfStintsWithEvenLaptimes -= 1
                ' Example: 90 laps left give 2 full stints plus a 30-lap partial stint, instead of
                ' 3 full stints and an empty one.
                aLastStintLengthInLaps = aEstimatedNumberOfLapsInMaxStint
            End If


            'Step 7 produce the estimates.
            If (aLastStintLengthInLaps > aEstimate.EstimatedStints.First.NumberOfLaps) OrElse (aLastStintLengthInLaps <= 1) Then
                'Estimate the end of the current lap
                Dim previousEndTime As Double = aLastStartFinishTime
                ' This branch is taken when the partial stint is longer than the stint now being
                ' driven, or one lap or shorter. The current stint is then closed after its
                ' current lap and the partial stint gets its own stint. The next line measures the
                ' time from the last crossing to the end of the first stint.
                Dim CurrentLapFractionToFinishLine As Double = aEstimate.EstimatedStints.First().EndTime - previousEndTime
                Dim aFractionOfLap As Double = ((CurrentLapFractionToFinishLine) / aLapTime) + 0.000001
                ' The small addition pushes a whole number of laps past the integer, so ceiling
                ' minus value always lies in [0, 1). The Max with 1 below therefore makes the
                ' closing piece one lap scaled by the in-lap ratio.
                aFractionOfLap = Math.Ceiling(aFractionOfLap) - aFractionOfLap
                Dim aLastBitOfStintTime2 As Double = Math.Max(1, aFractionOfLap) * aLapTime * aRaceProjectionSettingsContainer.InLapRatio
                ' Stop after the current lap, fuelled for the laps done in this stint plus the one
                ' being finished.
                Dim aPitStopTime = GetEstimatedPitstopTime(New EstimatedPitStopCalculationParameters(aPitStopTimeCalculationSettings, aCurrentStintIndex + aNewEstimatedStints.Count, aNumberOfLapsCompletedInCurrentStint + 1, previousEndTime + aLastBitOfStintTime2, aRaceProjectionSettingsContainer.SessionLength, officialRaceLength))

                aPrevLapNumber += 1
                Dim aNewLapsList2 As List(Of EstimatedLap) = {New EstimatedLap(aPrevLapNumber, aPrevStintLapNumber, previousEndTime + aLastBitOfStintTime2, aLapTime)}.ToList()
                Dim StintPace As EstimatedStint

                ' The current stint is reduced to this single closing lap, keeping the estimate's
                ' original start time.
                StintPace = New EstimatedStint(aEstimate.EstimatedStints.First.StartTime, previousEndTime + aLastBitOfStintTime2, 1, aNewLapsList2)
                aNewEstimatedStints.Add(StintPace)

                ' The next stint starts after the closing lap and the stop.
                previousStartFinishTime = previousEndTime + aPitStopTime + aLastBitOfStintTime2

                ' A partial stint longer than the current stint follows as a separate stint. Its
                ' first lap was represented by the closing lap above, so it gets one lap fewer.
                If aLastStintLengthInLaps > aEstimate.EstimatedStints.First.NumberOfLaps Then
                    'The first lap was added above, the rest of the partial stint follows
                    Dim aNumberOfOddStints As Integer = aLastStintLengthInLaps - 1
                    Dim aNewLapsList As New List(Of EstimatedLap)
                    If (aPrevLapNumber <> -1) Then
                        For j = 1 To aNumberOfOddStints
                            aPrevLapNumber += 1
                            ' Laps are spaced exactly one lap time apart, with stint lap numbers
                            ' restarting at 1.
                            aNewLapsList.Add(New EstimatedLap(aPrevLapNumber, j, previousStartFinishTime + (j * aLapTime), aLapTime))
                        Next
                    End If

                    ' The stop index is one higher than the stints listed so far, and its fuel
                    ' load covers the partial stint's laps.
                    Dim anEstPitStopTime As Double = GetEstimatedPitstopTime(New EstimatedPitStopCalculationParameters(aPitStopTimeCalculationSettings, aCurrentStintIndex + 1 + aNewEstimatedStints.Count, aNumberOfOddStints, previousStartFinishTime + (aNumberOfOddStints * aLapTime), aRaceProjectionSettingsContainer.SessionLength, officialRaceLength))
                    aNewEstimatedStints.Add(New EstimatedStint(previousStartFinishTime, previousStartFinishTime + (aNumberOfOddStints * aLapTime) - (aLapTime * (1 - aRaceProjectionSettingsContainer.InLapRatio)), aNumberOfOddStints, aNewLapsList))
                    ' The next start moves past the partial stint, less the in-lap saving, plus
                    ' its stop.
                    previousStartFinishTime += (aNumberOfOddStints * aLapTime) + anEstPitStopTime - (aLapTime * (1 - aRaceProjectionSettingsContainer.InLapRatio))
                End If

            Else
                'The partial stint starts from the current stint
                Dim aNumberOfOddStints As Integer = aLastStintLengthInLaps
                Dim aNewLapsList As New List(Of EstimatedLap)
                If (aPrevLapNumber <> -1) Then
                    For j = 1 To aNumberOfOddStints
                        aPrevLapNumber += 1
                        aNewLapsList.Add(New EstimatedLap(aPrevLapNumber, aPrevStintLapNumber + j, previousStartFinishTime + (j * aLapTime), aLapTime))
                    Next
                End If
                ' The stop after the partial stint, which is the first stop in this branch, so no
                ' extra index offset is added.
                Dim anEstPitStopTime As Double = GetEstimatedPitstopTime(New EstimatedPitStopCalculationParameters(aPitStopTimeCalculationSettings, aCurrentStintIndex + aNewEstimatedStints.Count, aNumberOfOddStints, previousStartFinishTime + (aNumberOfOddStints * aLapTime), aRaceProjectionSettingsContainer.SessionLength, officialRaceLength))
                aNewEstimatedStints.Add(New EstimatedStint(aEstimate.EstimatedStints.First.StartTime, previousStartFinishTime + (aNumberOfOddStints * aLapTime) - (aLapTime * (1 - aRaceProjectionSettingsContainer.InLapRatio)), aNumberOfOddStints, aNewLapsList))
                previousStartFinishTime += (aNumberOfOddStints * aLapTime) + anEstPitStopTime - (aLapTime * (1 - aRaceProjectionSettingsContainer.InLapRatio))
            End If
            'Step 7.2 Now produce a list of full stints.
            For i = 0 To aNumberOfStintsWithEvenLaptimes - 1
                ' Each full stint gets the maximum lap count, with its laps spaced one lap time
                ' apart from the stint start.
                Dim aNewLapsList As New List(Of EstimatedLap)
                If (aPrevLapNumber <> -1) Then

                    For j = 1 To aEstimatedNumberOfLapsInMaxStint
                        aPrevLapNumber += 1
                        aNewLapsList.Add(New EstimatedLap(aPrevLapNumber, j, previousStartFinishTime + (j * aLapTime), aLapTime))
                    Next
                End If

                ' Stop timing uses the pit-in moment of this stint, which is its start plus the
                ' full stint duration.
                Dim stintPitStopTime As Double = GetEstimatedPitstopTime(New EstimatedPitStopCalculationParameters(aPitStopTimeCalculationSettings, aCurrentStintIndex + aNewEstimatedStints.Count, aEstimatedNumberOfLapsInMaxStint, previousStartFinishTime + aLastBitOfStintTime, aRaceProjectionSettingsContainer.SessionLength, officialRaceLength))
                If i = aNumberOfStintsWithEvenLaptimes - 1 Then
                    'In the last stint the out lap is replaced by a full lap
                    aLastBitOfStintTime = aLastBitOfStintTime - (aLapTime * aRaceProjectionSettingsContainer.OutLapRatio) + aLapTime
                End If
                ' The stint's end uses the duration as it stands, which on the last pass includes
                ' a full final lap in place of the out lap.
                Dim aStint = New EstimatedStint(previousStartFinishTime, previousStartFinishTime + aLastBitOfStintTime, aEstimatedNumberOfLapsInMaxStint, aNewLapsList)
                aNewEstimatedStints.Add(aStint)
                ' The next stint begins after this one and its stop. On the last pass this value
                ' is not read again.
                previousStartFinishTime += aLastBitOfStintTime + stintPitStopTime
            Next

            'Step 8 - Make the result
            Dim res As New EstimatedRace(aNewEstimatedStints, aEstimate.NumberOfLapsAlreadyCompleted, aEstimate.EstimatedNumberOfLapsInACompleteStint, aEstimate.EstimatedLapTime, aEstimate.RaceEndMode, False)
            Return res
        Catch ex As Exception
            logger.Warn(ex, "{4308116D-9D49-4DC4-8C54-2FA3AFC2761B}", "Error computing alternate estimated race")
        End Try
        ' Reached only after an exception; an empty estimate is returned instead of Nothing.
        Return New EstimatedRace
    End Function

    ''' <summary>
    ''' Mutable snapshot of a projected moment: absolute session time, laps completed in the race
    ''' and laps completed in the current stint. The fields are public and written directly, so
    ''' shared instances are copied with Clone before being advanced.
    ''' </summary>
    Private Class EndOfStintState
        Public Time As Double
        Public TotalNumberOfLaps As Integer
        Public StintNumberOfLaps As Integer

        Public Sub New(aTime As Double, aTotalNumberOfLaps As Integer, aStintNumberOfLaps As Integer)
            Me.Time = aTime
            Me.TotalNumberOfLaps = aTotalNumberOfLaps
            Me.StintNumberOfLaps = aStintNumberOfLaps
        End Sub

        Public Function Clone() As EndOfStintState
            Return New EndOfStintState(Time, TotalNumberOfLaps, StintNumberOfLaps)
        End Function
    End Class

    ''' <summary>
    ''' Pairs a time with a lap count. It describes either an absolute point (session time and total
    ''' laps) or a duration (a full stint's seconds and laps), depending on the caller.
    ''' </summary>
    Private Class StintLength
        Public Time As Double
        Public NumberOfLaps As Integer

        Public Sub New(aTime As Double, aNumberOfLaps As Integer)
            Time = aTime
            NumberOfLaps = aNumberOfLaps
        End Sub

        Public Function Clone() As StintLength
            Return New StintLength(Time, NumberOfLaps)
        End Function

    End Class

    ''' <summary>
    ''' Bundles the inputs GetEstimatedPitstopTime may need. Which values are read depends on the
    ''' pit stop mode, so callers fill the unused ones with placeholders such as −1 or 0.
    ''' </summary>
    Private Class EstimatedPitStopCalculationParameters
        Public Sub New(aPitStopTimeCalculationSettings As PitStopTimeCalculationSettings, aPitStopIndex As Integer, aLengthOfPreviousStint As Integer, aTimeOfPitIn As Double, aRaceLength As Double, anOfficialRaceLength As Double)
            Me.PitStopTimeCalculationSettings = aPitStopTimeCalculationSettings
            Me.PitStopIndex = aPitStopIndex
            Me.LengthOfPreviousStint = aLengthOfPreviousStint
            Me.TimeOfPitIn = aTimeOfPitIn
            Me.RaceLength = aRaceLength
            Me.OfficialRaceLength = anOfficialRaceLength
        End Sub
        Public Property PitStopTimeCalculationSettings As PitStopTimeCalculationSettings
        ''' <summary>
        ''' Zero marks the stop after the first stint, which the VLN mode treats separately.
        ''' </summary>
        Public Property PitStopIndex As Integer
        Public Property LengthOfPreviousStint As Integer
        Public Property TimeOfPitIn As Double
        Public Property RaceLength As Double
        Public Property OfficialRaceLength As Double
    End Class

    ''' <summary>
    ''' Result of a trim: the final stint's start state, which Calculated pit mode may have moved
    ''' earlier, and its trimmed end.
    ''' </summary>
    Private Class TrimFinalStintResult
        Public Sub New(aStintStartState As StintLength, aStintLength As StintLength)
            Me.StintLength = aStintLength
            Me.StintStartState = aStintStartState
        End Sub

        Public Property StintLength As StintLength
        Public Property StintStartState As StintLength
    End Class

    ''' <summary>
    ''' Pit stop settings for one car. PitStopLengthMode selects which of the other values
    ''' GetEstimatedPitstopTime reads: the average, the manual time, or pit lane, refuel and tyre
    ''' times for the Calculated mode.
    ''' </summary>
    Private Class PitStopTimeCalculationSettings
        Public Sub New(aPitStopLengthMode As ePitStopLengthMode, anAveragePitStopTime As Double, aManuallyEnteredPitStopTime As Double, aRefuelRate As Double, aPitLaneTime As Double, aTimeForTyreChange As Double, aFuelTyresInParallel As Boolean)
            PitStopLengthMode = aPitStopLengthMode
            AveragePitStopTime = anAveragePitStopTime
            ManuallyEnteredPitStopTime = aManuallyEnteredPitStopTime
            RefuelRate = aRefuelRate
            PitLaneTime = aPitLaneTime
            TimeForTyreChange = aTimeForTyreChange
            FuelTyresInParallel = aFuelTyresInParallel
        End Sub

        Public Property PitStopLengthMode As ePitStopLengthMode
        Public Property AveragePitStopTime As Double
        Public Property ManuallyEnteredPitStopTime As Double
        Public Property PitLaneTime As Double
        Public Property RefuelRate As Double
        Public Property TimeForTyreChange As Double
        Public Property FuelTyresInParallel As Boolean
    End Class
End Class
