Imports BeldeVel.Core.NETStandard.Extensions.DoubleExtensions
Imports BeldeVel.Core.NETFramework
Imports BeldeVel.Core.NETFramework.Extensions.DataGridViewExtensions
Imports System.Globalization
Imports System.Runtime
Imports BrivoVik.Core.Interfaces
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums

Partial Public Class DataScoreboard

    '********************************************************************************************************************** class variables


    'Used to determine if a lap distance correction is needed.
    'Used to determine if a lap distance correction is needed.

    ''' <summary>
    ''' Returns True when leadingCar belongs after trailingCar. In race mode the order is more laps,
    ''' then higher sector index, then earlier elapsed time. Otherwise it is lower best lap. Equal
    ''' values also return True.
    ''' </summary>
    Private Function CheckSortCriteria(ByVal leadingCar As CarDataItem, ByVal trailingCar As CarDataItem) As Boolean
        If myIsRaceMode Then
            'Get order by laps first
            If leadingCar.NumberOfLapsCompleted > trailingCar.NumberOfLapsCompleted Then
                Return False
            ElseIf leadingCar.NumberOfLapsCompleted < trailingCar.NumberOfLapsCompleted Then
                Return True

            ElseIf leadingCar.CurrentSectorIndex > trailingCar.CurrentSectorIndex Then
                Return False
            ElseIf leadingCar.CurrentSectorIndex < trailingCar.CurrentSectorIndex Then
                Return True

            ElseIf leadingCar.ElapsedTime > trailingCar.ElapsedTime Then
                Return True
            ElseIf leadingCar.ElapsedTime < trailingCar.ElapsedTime Then
                Return False
            Else
                Return True
            End If
        Else
            If (leadingCar.BestLap > trailingCar.BestLap) Then
                Return True
            ElseIf (leadingCar.BestLap < trailingCar.BestLap) Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    Public Sub HandleDriverOverrideUIUpdateMessage(ByVal aMessage As Definitions.UIUpdate.Implementations.Messages.DriverOverrideUIUpdateMessage)
        Dim car As CarDataItem
        car = GetCarDataItemByID(aMessage.ItemID)

        ' Driver overrides for unknown IDs are ignored.
        If car IsNot Nothing Then
            car.HandleDriverOverrideUIUpdateMessage(aMessage.StintID, aMessage.DriverID, GetSessionLengthForDriveTimeCalculations(), myUserDefinedTrackInformation.AllowFirstLapAsBest)
        End If
    End Sub

    ''' <summary>
    ''' Handles update message from WIN and updates the race result for the specified car
    ''' </summary>
    Public Sub UpdateRaceResult(ByVal aCarID As String, ByVal numberOfLaps As Integer, ByVal totalTime As Double)
        For loop1 As Integer = 0 To myListOfCars.Count - 1

            If myListOfCars.Item(loop1).CarID = aCarID Then
                ' If the car rejects the result, the order is left untouched. Unknown car IDs are
                ' ignored.
                If Not myListOfCars.Item(loop1).UpdateRaceResult(numberOfLaps, totalTime) Then Exit Sub
                Me.CheckAndSort(loop1)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub UpdatePracticeResult(ByVal aCarID As String, ByVal bestLapIn As Integer, ByVal bestLap As Double, ByVal bestLapElapsedTime As Double, ByVal isRecovery As Boolean)
        For loop1 As Integer = 0 To myListOfCars.Count - 1
            If myListOfCars.Item(loop1).CarID = aCarID Then

                'Update the car data
                If Not myListOfCars.Item(loop1).UpdateBestLap(bestLapIn, bestLap, bestLapElapsedTime, isRecovery, mySessionInfo.CurrentSessionIdString, myIsRaceMode) Then Exit Sub

                ' Database updates are forced only for a real best lap above zero.
                If bestLap > 0 Then
                    'Force the database update for the overall best lap
                    OverallFastestLap.ForceDatabaseUpdate()

                    'Force the category fastest lap database update.
                    For Each Item As CategoryCorrelationItem In CategoryList
                        If (Item.CategoryID = myListOfCars(loop1).CurrentCategoryID) Then
                            Item.ClassBestLap.ForceDatabaseUpdate()
                            Exit For
                        End If
                    Next
                End If

                ' In race mode a best lap does not change the order, because race results drive
                ' the sorting.
                If myIsRaceMode Then Exit Sub
                Me.CheckAndSort(loop1)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub ResetSession()
        For Each Car As CarDataItem In myListOfCars
            Car.ResetBestLapTime()

            Car.ClearSessionVariables()
        Next

        ' The list is re-sorted because resetting best laps and session values changes every sort
        ' key.
        SortList()
    End Sub

    Public Sub UpdateLaptimeResult(ByVal message As GalveZa.Core.Definitions.Communication.Messages.LaptimeResultsUpdateMessage, ByVal isRecoveryOrTrackLimit As Boolean)
        Dim carID As String = message.CarID
        'Race result is updated for the user even in case of the Track Limit signal
        'IsRecoverySignal will be used to control the behavior of the UpdateLapResults method
        'Find the car with the corresponding id
        Dim carDataItem As CarDataItem = myListOfCars.FirstOrDefault(Function(p) p.CarID = carID)
        If carDataItem Is Nothing Then Exit Sub

        Dim carIndex = myListOfCars.IndexOf(carDataItem)

        If carDataItem.UpdateLapResults(message, myIsRaceMode, isRecoveryOrTrackLimit, myUIUpdateManager, mySessionInfo.CurrentSessionIdString) Then
            'Do not send a category best lap update if there was no best lap.

            If ((message.BestLaptime > 0) AndAlso (message.BestLaptime.IsValid())) Then

                'Force the database update for the overall best lap if this corresponds to it
                If OverallFastestLap.BestLapBy = carID Then
                    OverallFastestLap.ForceDatabaseUpdate()
                End If

                'Force the category fastest lap database update if needed.
                Dim categoryBestLap As CategoryCorrelationItem

                categoryBestLap = CategoryList.FirstOrDefault(Function(p) p.CategoryID = carDataItem.CurrentCategoryID)

                If categoryBestLap IsNot Nothing AndAlso categoryBestLap.ClassBestLap.BestLapBy = carID Then
                    categoryBestLap.ClassBestLap.ForceDatabaseUpdate()
                End If

            End If

            ' The order is checked only when UpdateLapResults reports a change.
            CheckAndSort(carIndex)
        End If

    End Sub

    Public Sub UpdateSectorTimeResult(ByVal message As GalveZa.Core.Definitions.Communication.Messages.SectorTimeResultsUpdateMessage)
        Dim carID As String = message.CarID

        For loop1 As Integer = 0 To myListOfCars.Count - 1
            If myListOfCars.Item(loop1).CarID = carID Then
                ' Sector results never change the running order, so no sort is needed here.
                myListOfCars.Item(loop1).UpdateSectorResults(message)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub UpdateSpeedTrapResult(ByVal message As GalveZa.Core.Definitions.Communication.Messages.TopSpeedResultsUpdateMessage)
        Dim carID As String = message.CarID

        For loop1 As Integer = 0 To myListOfCars.Count - 1
            If myListOfCars.Item(loop1).CarID = carID Then
                ' Speed trap results never change the running order, so no sort is needed here.
                myListOfCars.Item(loop1).UpdateSpeedTrapResults(message)
                Exit Sub
            End If
        Next
    End Sub

    Private Sub CheckAndSort(ByVal carIndex As Integer)

        ' Keep the reference before sorting, because carIndex can point at a different car once
        ' the list is re-sorted.
        Dim lCarDataItem As CarDataItem = myListOfCars.Item(carIndex)

        'Make sure the car list is still in the correct order if required
        If IsSortNeeded(carIndex) Then
            ' Sorting is skipped when the updated car is still in order, so most updates cost no
            ' full sort.
            myListOfCars.Sort(myScoreboardSorter)
        End If

        UpdateCarPositionAndInterval(lCarDataItem, Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish)
        UpdateCarClassPositionAndInterval(lCarDataItem, Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish)

        ' The WEC qualifying message is sent only outside race mode.
        If (Not myIsRaceMode And myIsWecQualiMode) Then
            myUIUpdateManager.EnqueueMessageToBothQueues(lCarDataItem.GetWECQualiResultUIUpdateMessage(Guid.Empty))
        End If

    End Sub ' CheckAndSort

    Public Sub UpdateXBestNumberOfLaps(aNumberOfLaps As Integer)
        For Each Item As CarDataItem In myListOfCars
            Item.UpdateNumberOfBestLapsToKeep(aNumberOfLaps)
        Next

    End Sub

    Public Sub UpdatePercentForXPercentBestLaps(aPercentage As Integer)
        For Each Item As CarDataItem In myListOfCars
            Item.UpdatePercentageForXPercentBestLaps(aPercentage)
        Next

    End Sub

    Public Sub UpdateMovingLaptimeAverageNumberOfLaps(ByVal windowsSize As Integer, ByVal xBestLaps As Integer)
        For Each Item As CarDataItem In myListOfCars
            Item.UpdateMovingLaptimeAverageQuantities(windowsSize, xBestLaps)
        Next
    End Sub

    Public Sub DeploySafetyCar()
        isSafetyCarDeployed = True
    End Sub
    Public Sub RetireSafetyCar()
        isSafetyCarDeployed = False

        For index As Integer = 0 To myListOfSafetyCarSectorCrossingOrder.Count - 1
            myListOfSafetyCarSectorCrossingOrder(index) = 0 'Set the order to zero so that next crossing is 1
            mySCACrossedSectorLine(index) = False

        Next

        For Each car In myListOfAllCars
            ' -1 marks every car, safety cars included, as having no crossing order until the next
            ' deployment.
            car.SafetyCarCrossingOrder = -1
        Next

        For Each Item As CarDataItem In listOfSafetyCars
            Dim SCA As SafetyCarDataItem = CType(Item, SafetyCarDataItem)

            If (SCA.RetireSafetyCar()) Then
                ' The MaxValue arguments mark the retired safety car as having no sector or times.
                ' A message is sent only when the car was actually retired.
                myUIUpdateManager.EnqueueMessageToBothQueues(New Definitions.UIUpdate.Implementations.Messages.SafetyCarUIUpdateMessage(SCA.CarID, False, Integer.MaxValue, Double.MaxValue, Double.MaxValue, Double.MaxValue, Double.MaxValue, SCA.IsLeMans))
            End If
        Next

    End Sub

    Public Sub HandleSafetyCarMessage(ByVal message As GalveZa.Core.Definitions.Communication.Messages.SafetyCarMessage, ByVal recall As Boolean, ByVal aStatsSettingsContainer As StatisticsSettingsContainer, ByVal aGenerateUIUpdateMessages As Boolean, ByVal anOptionsSettingsContainer As OptionsSettingsContainer)

        ' Deployment is only switched on here, from the track status. It is switched off only in
        ' RetireSafetyCar.
        If Not isSafetyCarDeployed Then
            If Me.mySessionInfo.GetTrackStatus = eTrackStatus.eTS_SafetyCarDeployed Then
                DeploySafetyCar()
            End If
        End If
        myIsLeMans = message.IsLeMans

        ' Double.MaxValue is the "no time of day" sentinel. Session time is derived only when it
        ' is invalid and a real time of day exists.
        If Not message.TimelineCrossingSessionTime.IsValid AndAlso message.TimelineCrossingTimeOfDay <> Double.MaxValue Then
            message.TimelineCrossingSessionTime = mySessionInfo.GetAccurateSessionTimeFromTimeOfDay(message.TimelineCrossingTimeOfDay)
        End If


        ' Without track info the message is dropped entirely, and no safety car is created.
        If myTrackInfo IsNot Nothing Then
            For Each carDataItem As CarDataItem In listOfSafetyCars
                Dim sca As SafetyCarDataItem = CType(carDataItem, SafetyCarDataItem)

                If sca.CarNumber = message.SafetyCarNumber Then
                    'We have found an existing safety car data item, so we have to handle the timeline crossing and send UI update messages.

                    If (message.IsInPitLane Or message.IsPitIn) Then
                        If (sca.RetireSafetyCar()) Then
                            myUIUpdateManager.EnqueueMessageToBothQueues(New Definitions.UIUpdate.Implementations.Messages.SafetyCarUIUpdateMessage(sca.CarID, False, Integer.MaxValue, Double.MaxValue, Double.MaxValue, Double.MaxValue, Double.MaxValue, sca.IsLeMans))
                        End If
                        Exit Sub

                    End If

                    Dim lastTimingLine As DataContainers.SectorInfo
                    Dim nextTimingLine As DataContainers.SectorInfo

                    lastTimingLine = myTrackInfo.GetOnTrackSectorFromFinalTimeLineCrossing(message.TimelineNumber)
                    nextTimingLine = myTrackInfo.GetNextOnTrackSectorFromFinalTimeLineCrossing(message.TimelineNumber)

                    If lastTimingLine Is Nothing OrElse nextTimingLine Is Nothing Then
                        'No data on this timing line or the next timing line, so don't process.
                        sca.HandleSectorLineCrossing(message.TimelineCrossingTimeOfDay, message.TimelineCrossingSessionTime)
                        Exit Sub
                    End If

                    sca.Deploy()
                    ' Sector index 0 on the next line means this crossing is the finish line, so
                    ' the end of the lap is recorded first.
                    If nextTimingLine.SectorIndex = 0 Then
                        sca.HandleEndOfLap_ElapsedTimeOnly(message.TimelineCrossingSessionTime, False)
                    End If

                    ' The first crossing of a safety car has no previous crossing (stored as 0).
                    ' In that case no rolling lap is built, because the sector time would then be
                    ' the whole session time.
                    Dim handleRollingLap As Boolean = (sca.LastTimeOfDayOfSectorStripCrossing <> 0)

                    ' Example: a previous crossing at 100.0 and this one at 145.5 give a sector
                    ' time of 45.5 seconds.
                    Dim sectorTime As Double = message.TimelineCrossingSessionTime - sca.LastTimeOfDayOfSectorStripCrossing


                    ' At Le Mans only the car numbered "SCA" resets the shared sector crossing
                    ' order. Elsewhere any safety car crossing resets it.
                    If Not myIsLeMans OrElse (myIsLeMans AndAlso sca.CarNumber = "SCA") Then
                        ' The index check keeps a timing line beyond the configured sectors from
                        ' indexing past the crossing lists.
                        If nextTimingLine.SectorIndex < myListOfSafetyCarSectorCrossingOrder.Count Then
                            'We still need to reset this flag at the start of the race
                            mySCACrossedSectorLine.Item(nextTimingLine.SectorIndex) = True
                            'With safety car in at start not at end we need to reset for end of lap.
                            myListOfSafetyCarSectorCrossingOrder(nextTimingLine.SectorIndex) = 0 'Set the order to zero so that next crossing is 1
                        End If
                    End If

                    sca.HandleSectorLineCrossing(lastTimingLine.SectorName, sectorTime, eBestType.ePersonaleBest, mySessionInfo.GetTrackStatus, nextTimingLine.SectorIndex, lastTimingLine.SectorIndex, message.TimelineCrossingSessionTime, message.TimelineCrossingSessionTime, sca.IsInPits, message.TimelineNumber, False, False, mySessionInfo.CurrentSessionType, anOptionsSettingsContainer, False)

                    If handleRollingLap Then
                        'Update the rolling lap best calculation for best types and personal best values.
                        sca.BestRollingLapItem.UpdateBestRollingLap(lastTimingLine.SectorIndex, lastTimingLine.SectorName, sectorTime)
                        If sca.BestRollingLapItem.CurrentBestRollingLap <> Double.MaxValue Then
                            'Add the rolling lap to the lap time list
                            sca.AddLapTimeToList(sca.BestRollingLapItem.CurrentBestRollingLap)
                        End If
                    End If

                    Dim averageSectorTime As Double = sca.GetAverageSectorTimeForCalculations(nextTimingLine.SectorIndex, eTrackStatus.eTS_SafetyCarDeployed, myTrackMapDefinitionContainer)

                    myUIUpdateManager.EnqueueMessageToBothQueues(New Definitions.UIUpdate.Implementations.Messages.SafetyCarUIUpdateMessage(sca.CarID, True, nextTimingLine.SectorIndex, message.TimelineCrossingSessionTime, averageSectorTime, sca.BestRollingLapItem.CurrentRollingLap, sca.GetAverageLapTime, message.IsLeMans))


                    If aGenerateUIUpdateMessages Then
                        'Here we need to create a gap ahead and behind to the one car in front and behind on the road who is on the same sector strip.
                        Dim timeOfDayOfSectorLineCrossing As Double = sca.GetSectorLastCrossingElapsedTime(lastTimingLine.SectorIndex)

                        For Each item In myListOfCars
                            Dim crossingTime As Double = item.GetSectorLastCrossingElapsedTime(lastTimingLine.SectorIndex)

                            ' Zero and Double.MaxValue mark cars that have not crossed this line
                            ' yet, and these get no gap.
                            If crossingTime > 0 AndAlso crossingTime <> Double.MaxValue Then
                                ' Math.Abs makes the gap unsigned. A car that crossed 2.5 s before
                                ' the safety car gets the same gap as one that crossed 2.5 s after
                                ' it, e.g. |200.0 - 197.5| = 2.5.
                                Dim gapBehind As Double = Math.Abs(timeOfDayOfSectorLineCrossing - crossingTime)

                                sca.AddGapBehind(item.CarID, gapBehind, timeOfDayOfSectorLineCrossing)
                            End If
                        Next

                        'this is done to incorporating the gaps among sca only if sca is deployed.
                        If Me.isSafetyCarDeployed Then
                            For Each Item In listOfSafetyCars
                                ' Skips the safety car itself so that it gets no gap to its own
                                ' crossing.
                                If Not Object.ReferenceEquals(sca, Item) Then
                                    Dim crossingTime As Double = Item.GetSectorLastCrossingElapsedTime(lastTimingLine.SectorIndex)

                                    If crossingTime > 0 AndAlso crossingTime <> Double.MaxValue Then
                                        Dim gapBehind As Double = Math.Abs(timeOfDayOfSectorLineCrossing - crossingTime)
                                        sca.AddGapBehind(Item.CarID, gapBehind, timeOfDayOfSectorLineCrossing, True)
                                    End If
                                End If
                            Next
                        End If

                        myUIUpdateManager.EnqueueMessageToBothQueues(sca.GetTrackGapUIUpdateMessage((nextTimingLine.SectorIndex = 0)))
                    End If

                    ' Only the first safety car with a matching number is handled per message.
                    Exit Sub
                End If
            Next

            ' An unknown safety car is created once and the message is handled again with recall
            ' True. If it still finds no match, nothing more is created, which stops the
            ' recursion.
            If Not recall Then
                'Create the safety car data item
                Dim SCA As SafetyCarDataItem
                SCA = CreateSafetyCar(message.SafetyCarNumber, message.SafetyCarNumber, "SafetyCar", "SafetyCar", "", "", mySessionInfo.CurrentSessionID, aStatsSettingsContainer, Drawing.Color.Empty, False, message.SafetyCarNumber, BeldeVel.Core.NETStandard.Enums.eDashStyle.eDS_Solid, message.IsLeMans)
                listOfSafetyCars.Add(SCA)
                Me.HandleSafetyCarMessage(message, True, aStatsSettingsContainer, aGenerateUIUpdateMessages, anOptionsSettingsContainer)
            End If


        End If

    End Sub

    Public Function GetTrackInfoTimingLineList() As List(Of String)
        ' An empty list is returned instead of Nothing when no track is loaded.
        If myTrackInfo Is Nothing Then Return New List(Of String)
        Return myTrackInfo.GetListOfTimingLines

    End Function


    Public Sub ResetXPercentBestCalculations()
        For Each CarItem As CarDataItem In myListOfAllCars
            CarItem.ResetXPercentBestCalculations()
        Next
    End Sub

    Public Sub ClearXPercentBestHoldingList()
        For Each item As CarDataItem In myListOfAllCars
            item.ClearXPercentBestHoldingList()

        Next
    End Sub

    Public Sub HandleScoreboardReset(aStatsSettingsContainer As StatisticsSettingsContainer)
        ' ToList iterates a copy, so the car list can change while cars are reset. Cars and
        ' categories are reset but kept, unlike in HardScoreboardReset.
        For Each carItem As CarDataItem In myListOfCars.ToList
            carItem.ResetAllVariables(aStatsSettingsContainer)
            carItem.ClearSessionVariables()
        Next

        For Each Item As CategoryCorrelationItem In CategoryList.ToList
            Item.ResetVariables()

        Next

        'Reset the laptime and sector crossing lists used to calculate laps and not time.
        myLeaderTimeCrossingList.Clear()

        myLeaderSectorCrossingList.Clear()

        mySessionInfo.Clear()

        'Reset the overall best lap
        OverallFastestLap.Reset()

        'Reset the best rolling lap
        myBestRollingLap.Reset()

        ClearTrackInformation()

        ' The car lists are cleared only after every car has been reset.
        ClearCarLists()

        myAvoidStartFinishCorrection = False

    End Sub

    Public Sub HardScoreboardReset()
        ClearCarLists()

        ' Unlike HandleScoreboardReset, this drops all cars and categories instead of resetting
        ' them.
        myListOfAllCars.Clear()

        CategoryList.Clear()

        'Reset the laptime and sector crossing lists used to calculate laps and not time.
        myLeaderTimeCrossingList.Clear()
        myLeaderSectorCrossingList.Clear()

        mySessionInfo.Clear()

        'Reset the overall best lap
        OverallFastestLap.Reset()

        'Reset the best rolling lap
        myBestRollingLap.Reset()

        ClearTrackInformation()

        myAvoidStartFinishCorrection = False

    End Sub


    ''' <summary>
    ''' Called from DOAL for each new session to update the track parameters for given a current SessionID
    ''' </summary>
    Public Sub UpdateUserDefinedTrackInformation(ByVal aFuelOnlyCutoffTime As Double, ByVal aCurrentSessionID As String, ByVal aPitlaneNotAtStartFinish As Boolean,
                                                 ByVal anAllowFirstLapAsBest As Boolean, ByVal anInLapRatio As Double, ByVal anOutLapRatio As Double,
                                                 ByVal anUseDefaultMapAverageForExtrapolation As Boolean)

        myUserDefinedTrackInformation.FuelOnlyPitstopCutoffTime = aFuelOnlyCutoffTime
        myUserDefinedTrackInformation.PitlaneNotAtStartFinish = aPitlaneNotAtStartFinish
        myUserDefinedTrackInformation.AllowFirstLapAsBest = anAllowFirstLapAsBest
        myRaceProjectionSettingsContainer.InLapRatio = anInLapRatio
        myRaceProjectionSettingsContainer.OutLapRatio = anOutLapRatio

        ' Only cars in myListOfCars get the new cutoff and extrapolation setting.
        For Each carDataItem As CarDataItem In myListOfCars
            carDataItem.UpdateFuelOnlyCutoffTime(aFuelOnlyCutoffTime, aCurrentSessionID)

            'this is not dependent on fuel session, hence need not be called in above function.
            carDataItem.UpdateDefaultMapAverageForExtrapolation(anUseDefaultMapAverageForExtrapolation)
        Next

        'We need to trigger out time remaining calculations here.
        myUseDefaultAverageForMapExtrapolation = anUseDefaultMapAverageForExtrapolation

        ' Finish projections are recalculated only in race mode.
        If IsRaceMode Then
            RunEstimatedTimeRemainingCalculation()
        End If

    End Sub

    Public Sub SetPitThresholdList(ByVal aList As List(Of ManualPitStopDetectionThresholdItem))
        myListOfPitThreshold = aList
    End Sub

    Public Sub UpdateTechnicalPitStopValues(ByVal technicalPitStops As List(Of DataContainers.TechnicalPitStop))
        'for B band we always have only one technical pitstop period because HD does not allow more than once
        If (technicalPitStops.Count = 1) Then
            myIsTechnicalPitStopRequired = technicalPitStops.First.IsEnabled
            ' Hours are converted to seconds, e.g. 2.5 h becomes 9000 s. The length is stored
            ' unconverted.
            myTechnicalStopStartTime = technicalPitStops.First.StartTime * 3600
            myTechnicalPitStopEndTime = technicalPitStops.First.EndTime * 3600
            myTechnicalPitStopLength = technicalPitStops.First.Length
        End If
    End Sub

    Public Sub UpdateRaceProjectionSettingsContainer(aRaceProjectionSettings As RaceProjectionSettingsContainer)
        myRaceProjectionSettingsContainer = aRaceProjectionSettings

        If IsRaceMode Then
            RunEstimatedTimeRemainingCalculation()
        End If

    End Sub

    Private Sub UpdateEstimatedTimeRemainingCalculation(aCurrentCar As CarDataItem)
        RequestUpdateEstimatedTimeRemainingCalculation()
    End Sub

    ''' <summary>
    ''' The expected order is more estimated laps first, then the earlier estimated finish time. The
    ''' first pair out of order returns True, e.g. a car on 51 laps behind one on 50. Lists of zero
    ''' or one car return False.
    ''' </summary>
    Private Function IsSortRequiredForEstimatedFinishTime() As Boolean
        For loop1 As Integer = 1 To myListOfCarsForEstimatedFinishTime.Count - 1
            Dim thisCar As CarDataItem = myListOfCarsForEstimatedFinishTime.Item(loop1)
            Dim prevCar As CarDataItem = myListOfCarsForEstimatedFinishTime.Item(loop1 - 1)

            'If this cars lap number is higher than the previous cars, then we know it is in the wrong position.
            If (thisCar.EstimatedNumberOfLapsCompleted > prevCar.EstimatedNumberOfLapsCompleted) _
                OrElse (thisCar.EstimatedNumberOfLapsCompleted = prevCar.EstimatedNumberOfLapsCompleted _
                     And thisCar.EstimatedFinishTime < prevCar.EstimatedFinishTime) Then
                'The previous position isn't correct so the list needs to be sorted.
                Return True
            End If
        Next

        'We have gone through every car in the list and didn't find an incorrect position so we don't need to sort the list.
        Return False
    End Function

    Public Function GetSessionLength() As Double
        Dim calculatedSessionLength As Double

        calculatedSessionLength = 0

        ' Example: with a UTC offset of 2 h, a session starting at 14:00 local time and a finish
        ' of "18:30" gives 16200 s. The date always comes from the session start, so a finish
        ' earlier in the day than the start gives a negative length.
        If myRaceProjectionSettingsContainer.UseTimeOfDayForTimedSession Then
            'convert the time of day to length
            If (mySessionInfo.SessionTimeOfDayMode = eSessionTimeOfDayMode.eSTODM_NoSessionStartTimeOfDay) Then
                ' Without a session start time of day the length cannot be computed, and 0 is
                ' returned.
                Return 0
            End If

            ' SessionStartTime is used as Unix seconds in UTC. CLng rounds it to whole seconds
            ' before the conversion.
            Dim sessionStartSeconds As Double = mySessionInfo.SessionStartTime

            Dim spoonerFeedTime As DateTime
            If Not Date.TryParseExact(myRaceProjectionSettingsContainer.RaceFinishTimeOfDay.Trim, "HH:mm",
                                      CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, spoonerFeedTime) Then
                'Can't parse time, so return a zero time.
                Return 0
            End If

            'Get the timezone offset for our in-game race session
            Dim gameTimeZoneOffset As TimeSpan = TimeSpan.FromSeconds(mySessionInfo.UTCOffset * 3600)

            ' 2. Convert Unix time (UTC) to DateTimeOffset in UTC
            Dim gameTimeWithUtcOffset As DateTimeOffset = DateTimeOffset.FromUnixTimeSeconds(CLng(sessionStartSeconds))

            ' 3. Convert game time to the game's local timezone using its offset
            Dim gameTimeLocalTime As DateTimeOffset = gameTimeWithUtcOffset.ToOffset(gameTimeZoneOffset)

            ' 4. Get the segment date (today's date in the game's timezone)
            Dim todaysDate As DateTimeOffset = gameTimeLocalTime

            ' 5. Construct finish time with todays date in the game's timezone
            Dim raceFinishTime As New DateTimeOffset(todaysDate.Year, todaysDate.Month,
                                                     todaysDate.Day, spoonerFeedTime.Hour, spoonerFeedTime.Minute, 0,
                                                     gameTimeZoneOffset)

            ' 6. Convert raceFinishTime back to UTC for Unix time math
            Dim raceFinishTimeUtc As DateTimeOffset = raceFinishTime.ToUniversalTime()

            ' 7. Calculate seconds until race finish, using Unix time (UTC)
            Return raceFinishTimeUtc.ToUnixTimeSeconds() - sessionStartSeconds
        Else
            ' Example: a session length of 3600 s with 300 s of extra time gives 3900 s.
            If myRaceProjectionSettingsContainer.RaceLengthMode = Definitions.UIUpdate.Implementations.Messages.eRaceLengthMode.eRM_TimeExtraLap Then
                calculatedSessionLength = myRaceProjectionSettingsContainer.SessionLength + myRaceProjectionSettingsContainer.ExtraTime
            Else
                calculatedSessionLength = myRaceProjectionSettingsContainer.SessionLength
            End If
            Return calculatedSessionLength
        End If

    End Function


    Public Function GetSessionLengthForDriveTimeCalculations()

        If myRaceProjectionSettingsContainer IsNot Nothing Then

            ' The raw SessionLength is returned, so neither extra time nor a time of day finish
            ' affects drive time calculations.
            Return myRaceProjectionSettingsContainer.SessionLength

        Else
            Return GetSessionLength()

        End If

    End Function

    Public Sub RunEstimatedTimeRemainingCalculation()
        Dim currentSessionTime As Double
        Dim firstCar As CarDataItem 'First on the track
        Dim previousCarElapsedTime As Double
        Dim raceFinishCalculationContainer As RaceProjectionSettingsContainer
        Dim officialSessionLength As Double
        Dim officialRaceFinishTime As Double

        ' The reset request is cleared even when the calculation exits early below.
        _raceFinishCalculationResetRequired = False

        If myRaceProjectionSettingsContainer.DisableCalculations Then Exit Sub
        If myListOfCarsForEstimatedFinishTime.Count = 0 Then Exit Sub

        currentSessionTime = mySessionInfo.GetSessionTimeForRaceCalculation
        previousCarElapsedTime = Double.MinValue

        'Get the length of the session (time or laps in)
        raceFinishCalculationContainer = myRaceProjectionSettingsContainer
        officialSessionLength = GetSessionLength()

        ' The settings are cloned so that only this projection sees Laps mode. The shared settings
        ' keep LapsExtraLap.
        If myRaceProjectionSettingsContainer.RaceLengthMode = Definitions.UIUpdate.Implementations.Messages.eRaceLengthMode.eRM_LapsExtraLap AndAlso
           myRaceProjectionSettingsContainer.UseTimeOfDayForTimedSession AndAlso
           officialSessionLength > 0 Then
            'TimeOfDay race still in time and extra lap Mode must be converted to just "laps" mode until the race officially finishes
            raceFinishCalculationContainer = myRaceProjectionSettingsContainer.Clone
            raceFinishCalculationContainer.RaceLengthMode = Definitions.UIUpdate.Implementations.Messages.eRaceLengthMode.eRM_Laps
        End If

        officialRaceFinishTime = officialSessionLength

        'For the whole list
        For Each carDataItem As CarDataItem In myListOfCarsForEstimatedFinishTime

            'Calculate the estimated time remaining
            previousCarElapsedTime = carDataItem.ElapsedTime

            Dim carRaceFinishTime As Double = officialRaceFinishTime
            carRaceFinishTime = CorrectRaceFinishTime(officialRaceFinishTime, carDataItem)

            carDataItem.UpdateRaceFinishCalculation(carRaceFinishTime, officialSessionLength, raceFinishCalculationContainer, currentSessionTime)

        Next
        'If the fastest car has less number of laps (while its position is same as recorded by sorted vector) compared to slower car then estimated location becomes wrong.
        'So if that is the case we need to sort the vector again.
        firstCar = myListOfCarsForEstimatedFinishTime(0)


        ' The flag is treated as fallen once that last car's elapsed time is past the current
        ' session time. The order then comes from the race sorter instead of the estimate sorter.
        If previousCarElapsedTime > currentSessionTime Then
            'Checkered flag has fallen

            'Get the order of the cars!!
            myListOfCarsForEstimatedFinishTime.Sort(New RaceSorter)
            firstCar = myListOfCarsForEstimatedFinishTime(0)
        Else
            myListOfCarsForEstimatedFinishTime.Sort(New EstimatedTimeRemainingSorter)
            firstCar = myListOfCarsForEstimatedFinishTime(0)
            If (myRaceProjectionSettingsContainer.RaceFinishMode = Definitions.UIUpdate.Implementations.Messages.eRaceFinishMode.eRFM_NumberOfLaps) Then
                Dim hasRunOnce As Boolean = False
                Dim loopcount As Integer = 3
                Dim j = 0
                ' The loop runs at least once, because hasRunOnce starts False, and at most three
                ' times. It stops early once the car at the head of the list stays the same after
                ' a re-sort.
                While ((firstCar.CarID <> myListOfCarsForEstimatedFinishTime(0).CarID OrElse hasRunOnce = False) AndAlso j < loopcount)

                    j = j + 1
                    firstCar = myListOfCarsForEstimatedFinishTime(0)

                    Dim firstCarRaceFinishTime As Double = officialRaceFinishTime
                    firstCarRaceFinishTime = CorrectRaceFinishTime(officialRaceFinishTime, firstCar)

                    firstCar.UpdateRaceFinishCalculation(firstCarRaceFinishTime, officialSessionLength, raceFinishCalculationContainer, currentSessionTime)
                    hasRunOnce = True

                    'Only if the finish time is sensible
                    If firstCar.EstimatedFinishTime <> Double.MaxValue Then
                        ' Every other car is projected to the leader's estimated finish time. Only
                        ' the leader keeps a finish time based on the session length.
                        For carIndex As Integer = 1 To myListOfCarsForEstimatedFinishTime.Count - 1
                            myListOfCarsForEstimatedFinishTime(carIndex).UpdateRaceFinishCalculation(firstCar.EstimatedFinishTime, officialSessionLength, raceFinishCalculationContainer, currentSessionTime)

                        Next
                    End If
                    myListOfCarsForEstimatedFinishTime.Sort(New EstimatedTimeRemainingSorter)


                End While
            End If
        End If

        If firstCar.EstimatedFinishTime <> Double.MaxValue Then
            Dim originalFirstCarLastFinishCalcElapsedTime As Double = firstCar.EstimatedFinishTime
        End If

        ' Finish messages are sent on every completed run, whichever sorter was used.
        SendEstimatedFinishMessages(True)

    End Sub

    Private Function CorrectRaceFinishTime(ByVal officialRaceFinishTime As Double, ByVal car As CarDataItem) As Double

        ' AndAlso binds tighter than OrElse, so this reads as (LapsExtraLap and time of day and
        ' ExtraLapAfterTimeCertain) or TimePlusOneLap or TimeExtraLap. In those modes one
        ' estimated lap is added to the finish time, e.g. 3600 + 95.2 = 3695.2 seconds.
        If myRaceProjectionSettingsContainer.RaceLengthMode = Definitions.UIUpdate.Implementations.Messages.eRaceLengthMode.eRM_LapsExtraLap AndAlso
           myRaceProjectionSettingsContainer.UseTimeOfDayForTimedSession AndAlso myRaceProjectionSettingsContainer.ExtraLapAfterTimeCertain OrElse
           myRaceProjectionSettingsContainer.RaceLengthMode = Definitions.UIUpdate.Implementations.Messages.eRaceLengthMode.eRM_TimePlusOneLap OrElse
           myRaceProjectionSettingsContainer.RaceLengthMode = Definitions.UIUpdate.Implementations.Messages.eRaceLengthMode.eRM_TimeExtraLap Then


            Dim estimatedLapTime As Double = RaceFinishEstimationCalculations.GetEstimatedLapTime(myRaceProjectionSettingsContainer.UserEnteredAverageLapTimes, car.CarID, car.CurrentCategoryID, car.GetAverageLapTimeForCalculations)

            ' Double.MaxValue means no lap time estimate is available and is passed on unchanged,
            ' so callers must treat it as "no estimate" rather than as a time.
            If estimatedLapTime = Double.MaxValue Then
                Return Double.MaxValue
            End If


            officialRaceFinishTime = officialRaceFinishTime + estimatedLapTime

        End If
        Return officialRaceFinishTime

    End Function

    Public ReadOnly Property RaceFinishCalculationResetRequired As Object
        Get
            Return _raceFinishCalculationResetRequired
        End Get
    End Property

    Public Sub RequestUpdateEstimatedTimeRemainingCalculation()

        ' This only sets a flag, and the calculation itself runs elsewhere.
        ' RunEstimatedTimeRemainingCalculation clears the flag.
        _raceFinishCalculationResetRequired = True

    End Sub

End Class
