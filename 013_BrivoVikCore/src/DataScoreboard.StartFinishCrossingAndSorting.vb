' Processes a car's start/finish line crossing and builds the resulting database and UI messages.
' The car is found in myListOfCars, and repeated, stale or skipped-lap messages are filtered out.
' The lap is then closed on the car item, and the list is re-sorted only when the car is out of
' order with a neighbour. Positions, gaps, best laps, stints and energy tags follow. State shared
' across calls includes the order of myListOfCars, mySFLineCrossingCounter,
' mySessionInfo.NumberOfLapsCompleted and myAvoidStartFinishCorrection. Best-lap ranking goes
' through the category correlation items, then OverallFastestLap; projected laps use a separate
' check-only path.
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages

Partial Public Class DataScoreboard

    ''' <summary>
    ''' Callers must handle two kinds of early exit. An empty array comes back for a pending
    ''' session, a car waiting to enter the pits, an invalid lap or an unknown car. Nothing comes
    ''' back for repeated or stale messages. Once the car is matched, aCarUpdated refers to it even
    ''' on an early exit. Energy tag rows go into dbMessages rather than the returned array.
    ''' </summary>
    Public Function HandleBasicTimeCrossingMessage(message As BasicTimeCrossingMessage, aSessionID As Guid, aTrackStatus As eTrackStatus, ByRef aCarUpdated As CarDataItem, aStatsSetttingsContainer As StatisticsSettingsContainer, anIsReoveryMode As Boolean, dbMessages As List(Of IUIDbMessage)) As DB_AbstractInsertionMessage()

        Dim lNumberOfCarsInLap = 0
        Dim lNumberOfCarsBehind = 0
        Dim lCorrectLapTime As Double

        Dim lDBMessageList As New List(Of DB_AbstractInsertionMessage)

        ' A pending session yields an empty array rather than Nothing, so callers can tell it
        ' apart from a repeat.
        If (aTrackStatus = eTrackStatus.SessionPending) Then
            ' Session is not over yet so do not handle results message
            Return lDBMessageList.ToArray
        End If

        ' This is a linear search by CarID; the Exit For at the end means only the first matching
        ' car is processed.
        For i = 0 To myListOfCars.Count - 1
            If (myListOfCars.Item(i).CarID = message.CarID) Then
                aCarUpdated = myListOfCars.Item(i)
                ' Messages within 5 session-time units of the last crossing count as duplicates,
                ' e.g. last crossing 100.0 and message 103.2 gives 3.2 ≤ 5, so Nothing. Requiring
                ' a completed lap keeps the very first crossing from being dropped.
                If (Math.Abs(message.SessionTime - aCarUpdated.StartFinishElapsedTime) <= 5 AndAlso aCarUpdated.NumberOfLapsCompleted > 0) Then
                    Return Nothing ' Low level code calls for repetitions of the same message
                End If
                ' Leaving the loop here returns the still-empty message list, so no lap is closed
                ' for this car.
                If (myListOfCars.Item(i).CurrentStatus = eCarStatus.WaitingToEnterPits) Then
                    Exit For
                End If
                If (myListOfCars.Item(i).CheckIfRepeatBasicTimeCrossingMessage(message)) Then
                    Return Nothing ' Track Limits of Basic Message will be checked using Separate Message
                End If

                Dim lTrackLimitsFailure As Boolean = False
                ' A lap flagged invalid on the car ends processing with an empty array before any
                ' state is changed.
                If (message.LapNumber > 0 AndAlso myListOfCars.Item(i).CheckIfLapWasInvalid(message.LapNumber)) Then
                    lTrackLimitsFailure = True
                    Return lDBMessageList.ToArray()
                End If

                ' -2 marks a missing session time, which is rebuilt from the previous crossing:
                ' previous 600.0 plus lap 95.3 gives 695.3.
                If (message.SessionTime = -2) Then ' filled in by basic high-level
                    message.SessionTime = aCarUpdated.StartFinishElapsedTime + message.LapTime
                End If

                ' If car is in pitlane but has not yet crossed the line, then this basic timing message is actually the formation lap pass and we must first do the pitout
                If (aCarUpdated.IsInPits AndAlso aCarUpdated.IsInLap = False AndAlso aCarUpdated.IsOutLap = False AndAlso message.IsCrossingInPits = False) Then
                    ' The pit-out is processed before the lap is closed, so the car leaves pit
                    ' state first and its pit stop row comes first in the returned list.
                    Dim lPitOUtMessage As PitOutMessage
                    Dim lPitStopMessage As DB_PitStopMessage = Nothing
                    lPitOUtMessage = New PitOutMessage(aCarUpdated.CarID, message.SessionTime, -1, message.TimeOfDay)
                    lPitStopMessage = HandlePitOutMessage(lPitOUtMessage, mySessionInfo.CurrentSessionID, mySessionInfo, mySessionInfo.GetTrackStatus, aStatsSetttingsContainer)
                    If (lPitStopMessage IsNot Nothing) Then
                        lDBMessageList.Add(lPitStopMessage)
                    End If
                End If

                ' Add number of completed laps in any case - it will not follow normal workflow in the other class
                ' Add invalid laps to the car data item and get the lap number for existing laps
                If (message.LapNumber > 0 AndAlso myListOfCars.Item(i).NumberOfLapsCompleted + 1 < message.LapNumber) Then
                    ' Skipped lap numbers are recorded as invalid and the count is advanced, so
                    ' this crossing closes the message's lap. For example, with 3 laps completed
                    ' and a message for lap 6, laps 4 to 6 are recorded invalid and the count
                    ' becomes 5. A LapNumber of 0 or below skips both branches.
                    myListOfCars.Item(i).AddInvalidLap(myListOfCars.Item(i).NumberOfLapsCompleted + 1, message.LapNumber)
                    myListOfCars.Item(i).NumberOfLapsCompleted = message.LapNumber - 1
                ElseIf message.LapNumber > 0 AndAlso myListOfCars.Item(i).NumberOfLapsCompleted + 1 > message.LapNumber Then
                    Return Nothing
                End If

                ' This compares only other cars, and only those with Racing status are counted.
                ' The first branch counts a car whose last crossing lies between this car's
                ' previous and last crossings, e.g. previous 100, last 200, other 150. The second
                ' counts a car whose previous crossing came after this car's last one. Both also
                ' require the other car's last crossing to be earlier than this message.
                For Each lItem In myListOfCars
                    If (lItem.CarID <> myListOfCars.Item(i).CarID) Then
                        If (myListOfCars.Item(i).StartFinishElapsedTime > lItem.StartFinishElapsedTime And message.SessionTime > lItem.StartFinishElapsedTime) And myListOfCars.Item(i).PreviousStartFinishElapsedTime < lItem.StartFinishElapsedTime Then
                            If (lItem.CurrentStatus = eCarStatus.Racing) Then
                                lNumberOfCarsInLap += 1
                            End If
                        ElseIf (myListOfCars.Item(i).StartFinishElapsedTime < lItem.PreviousStartFinishElapsedTime And message.SessionTime > lItem.StartFinishElapsedTime) Then
                            If (lItem.CurrentStatus = eCarStatus.Racing) Then
                                lNumberOfCarsBehind += 1
                            End If
                        End If
                    End If
                Next

                myListOfCars.Item(i).UpdateNumberOfCarsPassesInLap(lNumberOfCarsInLap, lNumberOfCarsBehind)

                ' Double.MaxValue means no lap time was sent, so it is taken from the crossing
                ' gap, e.g. 795.4 − 700.0 = 95.4.
                If (message.LapTime = Double.MaxValue) Then
                    lCorrectLapTime = message.SessionTime - myListOfCars.Item(i).StartFinishElapsedTime
                Else
                    lCorrectLapTime = message.LapTime
                End If
                ' This runs before the lap-time check, so it happens even when the lap is later
                ' discarded.
                myListOfCars.Item(i).SetSectorCrossedAfterPitOut()

                ' A zero or negative lap time skips all lap handling, but any pit stop row already
                ' added is still returned.
                If (lCorrectLapTime > 0) Then

                    Dim lLapTooLong As Boolean = False
                    Dim lPitThresholdTime As Double = Double.MaxValue
                    Dim lLostTimeDueToLongPit As Double = 0

                    ' Cars already on an in or out lap are not checked against the threshold. A
                    ' lap longer than the threshold is treated as a pit stop: pit-in is handled
                    ' now and pit-out at the end. For example, threshold 120 and lap 150 give 30
                    ' lost, and pit-out is then sent at session time + 30.
                    If (myListOfPitThreshold IsNot Nothing AndAlso aCarUpdated.IsInLap = False AndAlso aCarUpdated.IsOutLap = False) Then
                        Dim aCurrentCategory As String = aCarUpdated.CurrentCategoryID
                        ' The threshold depends on the car's category and on whether the track is
                        ' green.
                        lPitThresholdTime = PitThresholdItemDescription.GetPitThresholdTime(myListOfPitThreshold, aCurrentCategory, aTrackStatus = eTrackStatus.Green)
                        If (lCorrectLapTime > lPitThresholdTime) Then
                            lLapTooLong = True
                            lLostTimeDueToLongPit = lCorrectLapTime - lPitThresholdTime
                            Dim lPitInMessage As New PitInMessage(message.CarID, message.SessionTime, -1)
                            HandlePitInMessage(lPitInMessage, mySessionInfo)
                        End If
                    End If

                    '------------------------------------------------------------------------------------------------------
                    'Best lap time areas
                    '------------------------------------------------------------------------------------------------------
                    Dim lPreviousBestLap As Double = myListOfCars.Item(i).BestLap
                    ' The previous best was captured above so that it can be demoted to second
                    ' best later. The lap number passed is completed + 1 because HandleEndOfLap
                    ' has not yet run. In, out and in-pits all count as a pit lap. The first lap
                    ' may be best if either the message or the track settings allow it.
                    Dim lBestTypeOfLap As eBestType = eBestType.NoBest
                    If (message.IgnoreForBest = False) Then
                        lBestTypeOfLap = HandleBestLaps(myListOfCars.Item(i), lCorrectLapTime, myListOfCars.Item(i).NumberOfLapsCompleted + 1, myListOfCars.Item(i).ElapsedTime, (myListOfCars.Item(i).IsInLap Or myListOfCars.Item(i).IsOutLap Or myListOfCars.Item(i).IsInPits), message.TrackLimits, myListOfCars.Item(i).CurrentLapID, myListOfCars.Item(i).GetCurrentStintID, (message.AllowFirstLapAsBest OrElse myUserDefinedTrackInformation.AllowFirstLapAsBest), New BestLapExtraInfo(myListOfCars.Item(i).LatchedLapPowerMode))
                    End If

                    Dim lTimeOfDay As Double
                    ' Only UseCurrentTimeOfDay takes the message's time; any other mode uses the
                    ' session's corrected time of day.
                    If (mySessionInfo.SessionTimeOfDayMode = eSessionTimeOfDayMode.UseCurrentTimeOfDay) Then
                        lTimeOfDay = message.TimeOfDay
                    Else
                        lTimeOfDay = mySessionInfo.GetCorrectedTimeOfDay
                    End If

                    ' The DSC flag is forced off for the first lap and for laps with track limits.
                    Dim lDSCUsedInLap As Boolean = myListOfCars.Item(i).HandleEndOfLap(message.SessionTime, lCorrectLapTime, aTrackStatus, lTimeOfDay, message.TrackLimits, myDrivingTimeCalculationSettingsContainer, (message.AllowFirstLapAsBest OrElse myUserDefinedTrackInformation.AllowFirstLapAsBest), lTrackLimitsFailure, message.LapNumber)
                    If (myListOfCars.Item(i).NumberOfLapsCompleted <= 1 OrElse message.TrackLimits) Then
                        lDSCUsedInLap = False
                    End If

                    ' The reference is taken before sorting because index i may point to a
                    ' different car afterwards.
                    Dim lCarDataItem As CarDataItem = myListOfCars.Item(i)

                    ' Sorting happens only when the car is out of order with a neighbour. In race
                    ' mode the session lap count then follows the new leader; otherwise it is set
                    ' to -1.
                    If (Me.IsSortNeeded(i)) Then
                        myListOfCars.Sort(myScoreboardSorter)

                        If (myIsRaceMode And myListOfCars.Count > 0) Then
                            mySessionInfo.NumberOfLapsCompleted = myListOfCars.Item(0).NumberOfLapsCompleted
                        Else
                            mySessionInfo.NumberOfLapsCompleted = -1
                        End If
                    End If

                    ' Positions and intervals are recomputed after any sort, so they reflect the
                    ' new order.
                    Me.UpdateCarPositionAndInterval(lCarDataItem, eGapUpdateType.AtStartFinish)
                    Me.UpdateCarClassPositionAndInterval(lCarDataItem, eGapUpdateType.AtStartFinish)
                    If (myIsRaceMode = False And myIsWecQualiMode = True) Then
                        myUIUpdateManager.EnqueueMessageToBothQueues(lCarDataItem.GetWECQualiResultUIUpdateMessage(Guid.Empty))
                    End If

                    ' The counter restarts when the leader crosses and rises with each later
                    ' crossing: the leader gets 1, and the next two cars get 2 and 3.
                    If (lCarDataItem.Position = 1) Then
                        mySFLineCrossingCounter = 1
                    Else
                        mySFLineCrossingCounter += 1
                    End If

                    '------------------------------------------------------------------------------------------------------
                    ' Database section
                    '------------------------------------------------------------------------------------------------------
                    Dim lLatchedPowerCurrentLap As Integer = lCarDataItem.LatchedLapPowerMode
                    ' A latched power mode of 0 falls back to myDefaultPower, for both the
                    ' database and UI records.
                    If (lLatchedPowerCurrentLap = 0) Then
                        lLatchedPowerCurrentLap = myDefaultPower
                    End If
                    ' The lap is a joker lap when the car's joker lap number equals its completed
                    ' lap count.
                    Dim lIsJokerLap As Boolean = lCarDataItem.JokerLapNumber = lCarDataItem.NumberOfLapsCompleted
                    ' This is the lap record for the crossing, carrying the updated position,
                    ' class position and pass counts.
                    lDBMessageList.Add(New DB_LapMessage(lCarDataItem.CurrentLapID, aSessionID.ToString(), message.CarID, lCarDataItem.GetCurrentDriverID().ToString, lCorrectLapTime, aTrackStatus, lCarDataItem.IsInPits, lCarDataItem.Position, lCarDataItem.PositionInClass, message.SessionTime, lCarDataItem.NumberOfLapsCompleted, lNumberOfCarsInLap, lNumberOfCarsBehind, lCarDataItem.IsInLap, lCarDataItem.IsOutLap, lCarDataItem.GetCurrentStintID, lDSCUsedInLap, lLatchedPowerCurrentLap, lIsJokerLap, message.TrackLimits, message.TimeOfDay))

                    ' Each configured gap graph is handled according to its reference type: a
                    ' specific car, a fixed reference lap time, or an automatic leader per
                    ' category.
                    For Each lGapGraphItem As ScoreboardGapDataItem In myListOfScoreboardGapDataItems
                        Select Case lGapGraphItem.GapGraphType
                            Case eGapGraphType.CarAsReference
                                If (lGapGraphItem.ReferenceCarID = lCarDataItem.CarID) Then
                                    Dim lNumberOfLapsCompleted As Integer = lCarDataItem.NumberOfLapsCompleted
                                    Dim lLeaderStartFinishTime As Double = lCarDataItem.StartFinishElapsedTime
                                    For Each aCar In myListOfCars
                                        Dim lTime As Double = aCar.GetGapDataItemElapsedTime(lNumberOfLapsCompleted)
                                    Next
                                Else
                                    '+++++++++++++++++++++++++++++++++
                                    ' Set up the gapped car information
                                    '+++++++++++++++++++++++++++++++++
                                    For Each aCar In myListOfCars
                                        If (aCar.CarID = lGapGraphItem.ReferenceCarID) Then
                                            Dim lGapLapTime As Double = aCar.GetGapDataItemElapsedTime(lCarDataItem.NumberOfLapsCompleted)
                                            If (lGapLapTime > 0) Then
                                                Dim lLeaderStartFinishTime As Double = lCarDataItem.StartFinishElapsedTime
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If

                            Case eGapGraphType.ReferenceLapTime
                                Dim lLeaderStartFinishTime As Double = lCarDataItem.StartFinishElapsedTime
                                Dim lReferenceTime As Double = lGapGraphItem.ReferenceLapTime
                                Dim lGraphLapTime As Double = lCarDataItem.NumberOfLapsCompleted

                            Case eGapGraphType.AutomaticVirtualLeader
                                ' Both tuple items can be Nothing when no car in the category has
                                ' gap data, hence the check that follows.
                                Dim lTuple As Tuple(Of CarDataItem, IndividualGapDataPoint) = GetLeaderOfGapGraph(lGapGraphItem.ReferenceCategoryID)
                                Dim lLeader As CarDataItem = lTuple.Item1
                                Dim lReferenceDataPoint As IndividualGapDataPoint = lTuple.Item2

                                If (lLeader IsNot Nothing AndAlso lReferenceDataPoint IsNot Nothing) Then
                                    If (lReferenceDataPoint.LapNumber > 0) Then
                                        ' The leader's average lap is elapsed time over laps, e.g.
                                        ' 1900 / 20 = 95.0. It is only recomputed when it differs
                                        ' from the stored reference.
                                        Dim lAverageLapTimeOfLeader As Double = lReferenceDataPoint.ElapsedTime / lReferenceDataPoint.LapNumber
                                        If (lAverageLapTimeOfLeader <> lGapGraphItem.ReferenceLapTime) Then
                                            ' When the leader changes, every car in
                                            ' myListOfAllCars has its data for this graph reset,
                                            ' not just the cars in myListOfCars.
                                            Dim lLeaderChanged = lGapGraphItem.SetNewLeaderAverageLapTime(lAverageLapTimeOfLeader)
                                            If (lLeaderChanged) Then
                                                For Each lCar In myListOfAllCars
                                                    lCar.ResetGapGraphDataStructure(lGapGraphItem.GraphID)

                                                    ' Go through each lap and get the lap elapsed time from the gap graph data
                                                    For LapNumber As Integer = 0 To lCar.NumberOfLapsInGapDataItem() - 1
                                                        Dim lGapToLapNumber As Integer = LapNumber + 1
                                                        Dim lGapLapElapsedGapTimeForThisCarLap As Double = lCar.GetGapDataItemElapsedTime(LapNumber + 1)

                                                        If (lGapLapElapsedGapTimeForThisCarLap > 0) Then
                                                        End If
                                                    Next

                                                Next
                                            End If
                                        Else
                                            Dim lLeaderStartFinishTime As Double = lCarDataItem.StartFinishElapsedTime
                                            Dim lReferenceTime As Double = lGapGraphItem.ReferenceLapTime
                                            Dim lGraphLapTime As Double = lCarDataItem.NumberOfLapsCompleted
                                        End If
                                    End If
                                End If
                        End Select
                    Next

                    ' Recovery mode skips the estimated-time-remaining calculation.
                    If (anIsReoveryMode = False) Then
                        UpdateEstimatedTimeRemainingCalculation(lCarDataItem)
                    End If

                    ' These are read before FinaliseEndOfLap, so the UI message carries the in/out
                    ' state as it stood before that call.
                    Dim lIsInLap As Boolean = lCarDataItem.IsInLap
                    Dim lIsOutLap As Boolean = lCarDataItem.IsOutLap
                    ' Return value is not necessarily a completed stint. It can also return a new stint based on existing driver. In such case DB_Stint does not have an end time
                    Dim lDB_StintMessage As DB_StintMessage = lCarDataItem.FinaliseEndOfLap(aSessionID, myDrivingTimeCalculationSettingsContainer, GetSessionLengthForDriveTimeCalculations())
                    If (lDB_StintMessage IsNot Nothing) Then
                        lDBMessageList.Add(lDB_StintMessage)
                    End If

                    Dim lDriver As DriverDataItem = lCarDataItem.GetCurrentDriver()

                    ' UI Update message for the driver - just the corrected driving time for the time being
                    Dim lDrivingTime As Double = -1
                    ' A missing driver or an unset corrected time (Double.MaxValue) is sent as -1.
                    If ((Not lDriver Is Nothing) AndAlso lDriver.CorrectedDrivingTime <> Double.MaxValue) Then
                        lDrivingTime = lDriver.CorrectedDrivingTime
                    End If

                    Dim lStint As Stint = lCarDataItem.GetCurrentStint
                    Dim lNumberOfLapsInStint As Integer = lCarDataItem.GetNumberOfLapsInCurrentStint

                    ' With the pit lane away from the start/finish line, the stint lap count is
                    ' reduced by one. Once a stint shows exactly one lap,
                    ' myAvoidStartFinishCorrection is set. It is a scoreboard-wide field, so from
                    ' then on the correction stops for all cars.
                    If (myUserDefinedTrackInformation.PitlaneNotAtStartFinish) Then
                        If (lCarDataItem.NumberOfStintsCompleted >= 0 AndAlso myAvoidStartFinishCorrection = False) Then
                            If (lNumberOfLapsInStint = 1) Then
                                myAvoidStartFinishCorrection = True
                            Else
                                lNumberOfLapsInStint -= 1
                            End If
                        End If
                    End If
                    ' The last argument is True when the session's UTCOffset is unset
                    ' (Double.MaxValue).
                    lCarDataItem.LastLapUIUpdateMessage = New LapUIUpdateMessage(lCarDataItem.CarID, Guid.Empty, lCarDataItem.PreviousLapID, lCarDataItem.GetCurrentStint.StintID, lCarDataItem.NumberOfLapsCompleted, lCarDataItem.LastLap, lCarDataItem.GetCurrentDriverID, aTrackStatus, lCarDataItem.ElapsedTime, lBestTypeOfLap, lNumberOfCarsInLap, lNumberOfCarsBehind, mySFLineCrossingCounter, lCarDataItem.GetAverageLapTimeForCalculations(), lCarDataItem.Position, lCarDataItem.PositionInClass, lDrivingTime, lStint.StintIndex, lNumberOfLapsInStint, lIsInLap, lIsOutLap, lDSCUsedInLap, lLatchedPowerCurrentLap, lIsJokerLap, message.TrackLimits, message.TimeOfDay, (Me.mySessionInfo.UTCOffset = Double.MaxValue))
                    myUIUpdateManager.EnqueueMessageToBothQueues(lCarDataItem.LastLapUIUpdateMessage)
                    ' Energy use is recorded only when a previous end-of-lap value exists and is
                    ' higher, e.g. 80 then 72 gives 8 used. The new value is always stored for the
                    ' next lap.
                    If (lCarDataItem.TelemetryRegister.ContainsKey("EnergyRemaining")) Then
                        Dim lNewEnergyRemaining As Double = lCarDataItem.TelemetryRegister.Item("EnergyRemaining")
                        If lCarDataItem.EnergyRemainingEndOfLap <> Double.MaxValue AndAlso lCarDataItem.EnergyRemainingEndOfLap > lNewEnergyRemaining Then
                            Dim lEnergUsed As Double = lCarDataItem.EnergyRemainingEndOfLap - lNewEnergyRemaining
                            dbMessages.Add(New DbInsertLapNumericTagMessage(lCarDataItem.PreviousLapID(), Globals.ENERGY_CONSUMED_LAP_NUMERIC_TAG_INFO.IDString(), lEnergUsed))
                            myUIUpdateManager.EnqueueMessageToBothQueues(New LapNumericTagUIUpdateMessage(lCarDataItem.CarID(), Guid.Empty, Guid.Empty, lCarDataItem.PreviousLapID(), Globals.ENERGY_CONSUMED_LAP_NUMERIC_TAG_INFO.ID(), lEnergUsed))
                        End If
                        lCarDataItem.EnergyRemainingEndOfLap = lNewEnergyRemaining
                        dbMessages.Add(New DbInsertLapNumericTagMessage(lCarDataItem.PreviousLapID(), Globals.ENERGY_REMAINING_LAP_NUMERIC_TAG_INFO.IDString(), lNewEnergyRemaining))
                        myUIUpdateManager.EnqueueMessageToBothQueues(New LapNumericTagUIUpdateMessage(lCarDataItem.CarID(), Guid.Empty, Guid.Empty, lCarDataItem.PreviousLapID(), Globals.ENERGY_REMAINING_LAP_NUMERIC_TAG_INFO.ID(), lNewEnergyRemaining))
                        If lCarDataItem.TelemetryRegister.ContainsKey("EnergyRefillRate") Then
                            Dim lEnergyRefillRate As Double? = lCarDataItem.TelemetryRegister.Item("EnergyRefillRate")
                            If lEnergyRefillRate.HasValue Then
                                If lEnergyRefillRate.Value > 0 Then
                                    ' Refill time is the missing percentage divided by the rate:
                                    ' remaining 72 at rate 2 gives 14. Values above 100 clamp to
                                    ' 0, and a rate of 0 or below writes nothing.
                                    Dim lRequiredEnergerRefillTime As Double = Math.Max(0, (100 - lNewEnergyRemaining)) / lEnergyRefillRate.Value
                                    dbMessages.Add(New DbInsertLapNumericTagMessage(lCarDataItem.PreviousLapID(), Globals.ENERGY_REFILL_TIME_NUMERIC_TAG_INFO.IDString(), lRequiredEnergerRefillTime))
                                    myUIUpdateManager.EnqueueMessageToBothQueues(New LapNumericTagUIUpdateMessage(lCarDataItem.CarID(), Guid.Empty, Guid.Empty, lCarDataItem.PreviousLapID(), Globals.ENERGY_REFILL_TIME_NUMERIC_TAG_INFO.ID(), lRequiredEnergerRefillTime))
                                End If
                            End If
                        End If
                    End If
                    If (Not lDriver Is Nothing) Then
                        ' The eBestType values are compared by order. A category-level or better
                        ' best demotes the previous best, if one existed, to second best before
                        ' the best lap message is sent.
                        If (lBestTypeOfLap > eBestType.NoBest) Then
                            If (lPreviousBestLap <> Double.MaxValue AndAlso lBestTypeOfLap >= eBestType.CategoryBestTime) Then
                                lCarDataItem.SecondBestLap = lPreviousBestLap
                                myUIUpdateManager.EnqueueMessageToBothQueues(New SecondBestLapUIUpdateMessage(Guid.Empty, lCarDataItem.CarID, lCarDataItem.CurrentCategoryID, lPreviousBestLap))
                            End If
                            myUIUpdateManager.EnqueueMessageToBothQueues(New BestLapUIUpdateMessage(Guid.Empty, lCarDataItem.CarID, lCarDataItem.CurrentCategoryID, lCarDataItem.LastLap, lBestTypeOfLap, lDriver.LastName, lCarDataItem.NumberOfLapsCompleted, lCarDataItem.StartFinishElapsedTime, lCarDataItem.PreviousLapID, lStint.StintID, lCarDataItem.SectorsFromBestLap))
                        End If
                        ' A clean lap that is not a category best, slower than the best but no
                        ' slower than the second best, becomes the new second best. For example,
                        ' best 90, second 92 and last 91 give a second best of 91.
                        If (message.TrackLimits = False AndAlso lBestTypeOfLap < eBestType.CategoryBestTime AndAlso lCarDataItem.LastLap <= lCarDataItem.SecondBestLap AndAlso lCarDataItem.LastLap > lCarDataItem.BestLap) Then
                            ' Second Best Lap Implementation - getting latest second best lap
                            lCarDataItem.SecondBestLap = lCarDataItem.LastLap
                            myUIUpdateManager.EnqueueMessageToBothQueues(New SecondBestLapUIUpdateMessage(Guid.Empty, lCarDataItem.CarID, lCarDataItem.CurrentCategoryID, lCarDataItem.LastLap))
                        End If
                        myUIUpdateManager.EnqueueMessageToBothQueues(lDriver.GetDriverUIUpdateMessage(lCarDataItem.CarID, Guid.Empty))
                    End If
                    ' This adds a placeholder row for the next lap number, with -1 for the lap
                    ' time, positions, session time and time of day.
                    lDBMessageList.Add(New DB_LapMessage(lCarDataItem.CurrentLapID, aSessionID.ToString(), message.CarID, lCarDataItem.GetCurrentDriverID().ToString, -1, aTrackStatus, False, -1, -1, -1, lCarDataItem.NumberOfLapsCompleted + 1, -1, -1, False, False, lCarDataItem.GetCurrentStintID, False, lLatchedPowerCurrentLap, lIsJokerLap, message.TrackLimits, -1))
                    ' Add a pit out message if lap time is too long
                    If (lLapTooLong) Then
                        ' The pit-out is shifted by the time lost beyond the threshold, matching
                        ' the pit-in sent at the crossing.
                        Dim lPitStopMessage As DB_PitStopMessage = HandlePitOutMessage(New PitOutMessage(aCarUpdated.CarID, message.SessionTime + lLostTimeDueToLongPit, lLostTimeDueToLongPit, -1), aSessionID, mySessionInfo, mySessionInfo.GetTrackStatus, aStatsSetttingsContainer)
                        If (lPitStopMessage IsNot Nothing) Then
                            lDBMessageList.Add(lPitStopMessage)
                        End If
                    End If
                    ' Latched parameters are reset last, after their power mode has been written
                    ' to the database and UI records.
                    aCarUpdated.ResetLatchedLapParameters()
                End If
                Exit For
            End If
        Next

        Return lDBMessageList.ToArray()

    End Function

    ''' <summary>
    ''' The first car in the category that has gap data seeds the choice. A later car replaces it
    ''' only when at least as many laps were covered in less elapsed time, e.g. lap 20 at 1890
    ''' replaces lap 20 at 1900. When no car qualifies, the tuple holds Nothing in both items.
    ''' </summary>
    Private Function GetLeaderOfGapGraph(aCategoryName As String) As Tuple(Of CarDataItem, IndividualGapDataPoint)

        Dim lLeader As CarDataItem = Nothing
        Dim lReferenceDataPoint As IndividualGapDataPoint = Nothing

        For Each lCar In myListOfCars
            Dim lLastIndividualDataPoint As IndividualGapDataPoint = lCar.GetLastLapInGapList()
            If (lLastIndividualDataPoint IsNot Nothing) Then
                If (lLeader Is Nothing AndAlso lCar.CurrentCategoryID = aCategoryName) Then
                    lLeader = lCar
                    lReferenceDataPoint = lLastIndividualDataPoint
                ElseIf (lCar.CurrentCategoryID = aCategoryName AndAlso lLastIndividualDataPoint.LapNumber >= lReferenceDataPoint.LapNumber AndAlso lLastIndividualDataPoint.ElapsedTime < lReferenceDataPoint.ElapsedTime) Then
                    lLeader = lCar
                    lReferenceDataPoint = lLastIndividualDataPoint
                End If
            End If
        Next

        Return New Tuple(Of CarDataItem, IndividualGapDataPoint)(lLeader, lReferenceDataPoint)

    End Function

    ''' <summary>
    ''' Pit laps are rejected except on lap 1, which allows a pit-out first lap to count, and
    ''' invalid laps are always rejected. Each correlation item with a matching category is
    ''' evaluated, and the last one's result is kept. A result above category level is promoted to
    ''' OverallBestTime only when OverallFastestLap accepts the time. No matching category gives
    ''' NoBest.
    ''' </summary>
    Public Function HandleBestLaps(aCar As CarDataItem, aLapTime As Double, aLapNumber As Integer, aLapElapsedTime As Double, isPitLap As Boolean, isInvalid As Boolean, aLapID As Guid, aStintID As Guid, anAllowFirstLapAsBest As Boolean, aBestLapExtraInfo As BestLapExtraInfo) As eBestType
        Dim lReturnValue As eBestType = eBestType.NoBest
        ' Pit out lap can be a best lap
        If ((isPitLap AndAlso aLapNumber <> 1) OrElse isInvalid) Then
            Return lReturnValue
        End If

        Dim lHighestBest As eBestType = eBestType.NoBest

        For Each lCategoryCorrelationItem As CategoryCorrelationItem In myCategoryCorrelationList
            If (aCar.CurrentCategoryID = lCategoryCorrelationItem.CategoryID) Then
                lHighestBest = lCategoryCorrelationItem.HandleBestLap(aLapTime, aCar, aLapNumber, aLapElapsedTime, aLapID, aStintID, anAllowFirstLapAsBest, aBestLapExtraInfo)
                If (lHighestBest > eBestType.CategoryBestTime) Then
                    If (OverallFastestLap.SetBestTime(aLapTime, aLapNumber, aLapElapsedTime, aCar.CarID, aLapID, aStintID, anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing)) Then
                        lHighestBest = eBestType.OverallBestTime
                    End If
                End If
            End If
        Next

        Return lHighestBest

    End Function

    ''' <summary>
    ''' Forwards the current red-flag record to every car in myListOfCars.
    ''' </summary>
    Public Sub UpdateCurrentRedTrackStatusRecord(trackStatusRecord As CurrentTrackStatusRecord)
        For Each lCarDataItem As CarDataItem In myListOfCars
            lCarDataItem.UpdateCurrentRedTrackStatusRecord(trackStatusRecord)
        Next
    End Sub

    ''' <summary>
    ''' Forwards the full list of red-flag records to every car in myListOfCars.
    ''' </summary>
    Public Sub UpdateRedTrackStatusRecords(trackStatusRecords As List(Of CurrentTrackStatusRecord))
        For Each lCarDataItem As CarDataItem In myListOfCars
            lCarDataItem.UpdateRedTrackStatusRecords(trackStatusRecords)
        Next
    End Sub

    ''' <summary>
    ''' This mirrors HandleBestLaps for projected times with two differences. Every pit lap is
    ''' rejected, with no lap-1 exception. The overall check uses IsBestTime, so OverallFastestLap
    ''' is not given the projected time through SetBestTime.
    ''' </summary>
    Public Function HandleBestProjectedLaps(aCar As CarDataItem, aProjectedLapTime As Double, aLapNumber As Integer, isPitLap As Boolean, aStintID As Guid, anAllowFirstLapAsBest As Boolean) As eBestType
        Dim lReturnValue As eBestType = eBestType.NoBest
        If isPitLap Then
            Return lReturnValue
        End If

        Dim lHighestBest As eBestType = eBestType.NoBest

        For Each lCategoryCorrelationItem As CategoryCorrelationItem In myCategoryCorrelationList
            If (aCar.CurrentCategoryID = lCategoryCorrelationItem.CategoryID) Then
                lHighestBest = lCategoryCorrelationItem.HandleBestProjectedLap(aProjectedLapTime, aCar, aLapNumber, aStintID, anAllowFirstLapAsBest)
                If (lHighestBest > eBestType.CategoryBestTime) Then
                    If (OverallFastestLap.IsBestTime(aProjectedLapTime, aLapNumber, anAllowFirstLapAsBest)) Then
                        lHighestBest = eBestType.OverallBestTime
                    End If
                End If
            End If
        Next

        Return lHighestBest

    End Function

    ''' <summary>
    ''' The car is compared only with its neighbours, through CheckSortCriteria with the earlier car
    ''' first. The first car is checked against the second, the last against the one before it, and
    ''' a middle car against both. A list of one or zero cars never needs sorting.
    ''' </summary>
    Private Function IsSortNeeded(carIndex As Integer) As Boolean
        ' Has to handle more than one car in list
        If (carIndex = 0 And myListOfCars.Count > 1) Then
            If (CheckSortCriteria(myListOfCars.Item(carIndex), myListOfCars.Item(carIndex + 1))) Then
                Return True
            Else
                Return False
            End If
        End If

        If (carIndex = myListOfCars.Count - 1 And myListOfCars.Count > 1) Then
            If (CheckSortCriteria(myListOfCars.Item(carIndex - 1), myListOfCars.Item(carIndex))) Then
                Return True
            Else
                Return False
            End If
        End If

        If (myListOfCars.Count > 1) Then
            If (CheckSortCriteria(myListOfCars.Item(carIndex), myListOfCars.Item(carIndex + 1)) Or CheckSortCriteria(myListOfCars.Item(carIndex - 1), myListOfCars.Item(carIndex))) Then
                Return True
            Else
                Return False
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Performs a full sort, then recomputes overall and class positions with the Normal update
    ''' type, using the leader's list of crossing times. An empty list skips the update.
    ''' </summary>
    Public Sub SortList()
        myListOfCars.Sort(myScoreboardSorter)
        If (myListOfCars.Count > 0) Then
            Me.UpdateCarPositionAndInterval(myListOfCars.Item(0).ListOfStartFinishElapsedTimes, eGapUpdateType.Normal)
            Me.UpdateCarClassPositionAndInterval(eGapUpdateType.Normal)
        End If
    End Sub

End Class
