' Keeps the overall and per-class running order, gap to leader and interval to the car ahead up to
' date for every car, and sends a UI message whenever a position changes. Three overall routines
' walk myListOfCars in its current order, treating index 0 as the leader and giving each car
' position index + 1, so that list must already be ranked before they run. One runs when a single
' car crosses start/finish, using the shared myLeaderTimeCrossingList. Another recomputes every
' car against a leader time list passed in by the caller, and the third runs at sector crossings
' using myLeaderSectorCrossingList. In race mode gaps come from crossing times lined up on the
' same lap; in WEC qualifying mode they come from WecQualiTime, and otherwise from BestLap. The
' class routine sorts its own competitor list first, and a separate handler turns tyre messages
' into a UI message and a database record.
Imports System.ComponentModel

Partial Public Class DataScoreboard

#Region " MEMBER VARIABLES "

#End Region

#Region " PRIVATE METHODS "

    ''' <summary>
    ''' Recalculates overall positions after one car crosses start/finish. Every car gets its
    ''' position refreshed, but in race mode only the car whose CarID matches aCarJustUpdated gets a
    ''' new gap, laps-behind count and interval. Its interval is also written onto the car ahead of
    ''' it. In the other modes every car with a valid time is recomputed.
    ''' </summary>
    Private Sub UpdateCarPositionAndInterval(ByVal aCarJustUpdated As CarDataItem, ByVal gapUpdateType As BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType)

        ' Laps the car is behind the leader, sent along with the gap; it stays 0 for the lap
        ' leader and in every non-race mode.
        Dim myNewNumberOfLapsLoggedForLeader As Integer = 0
        ' Double.MaxValue serves as the "no time" value, the same value later sent to the last car
        ' to clear its interval to the car behind.
        Dim myGapToLeaderGenuineTime As Double = Double.MaxValue
        Dim myIntervalToCarBehindGenuine As Double = Double.MaxValue

        ' The list order is the ranking, so index 0 is the leader and each car is given position
        ' iCarIndex + 1.
        For iCarIndex As Integer = 0 To myListOfCars.Count - 1

            If iCarIndex = 0 Then
                Dim myLeader As CarDataItem = myListOfCars.Item(iCarIndex)
                Dim myLeaderPosition As Integer = myLeader.Position
            End If

            ' A message is queued only when UpdateOverallPosition returns True. ReferenceEquals
            ' flags the exact object instance that triggered this update, not just a car with the
            ' same ID.
            If myListOfCars.Item(iCarIndex).UpdateOverallPosition(iCarIndex + 1, True, ReferenceEquals(aCarJustUpdated, myListOfCars(iCarIndex)), mySessionInfo.CurrentSessionIdString, False) = True Then

                ' The position has been updated for this driver so we need to send an update message to tell the UI
                myUIUpdateManager.EnqueueMessageToBothQueues(
                    New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage(
                        myListOfCars.Item(iCarIndex).CarID,
                        Guid.Empty,
                        myListOfCars.Item(iCarIndex).Position,
                        BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage.PositionType.Overall,
                        BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap,
                        myListOfCars.Item(iCarIndex).NumberOfPositionsGainedLastLapOverall))

            End If

            ' Race gaps are time differences at the line on the same lap; non-race gaps are
            ' differences between single lap times.
            If myIsRaceMode = True Then

                ' The NumberOfLapsCompleted > 0 check also keeps the lap index (laps - 1) used
                ' below from going negative.
                If (myListOfCars.Item(iCarIndex).CarID = aCarJustUpdated.CarID) AndAlso myListOfCars.Item(iCarIndex).NumberOfLapsCompleted > 0 Then
                    ' This car has crossed the line so calculate its position
                    ' Add leader times until the number of laps is the same as the car just updated
                    If myLeaderTimeCrossingList.Count < myListOfCars.Item(iCarIndex).NumberOfLapsCompleted Then

                        ' myLeaderTimeCrossingList holds one start/finish time per lap at index
                        ' lap - 1. The first car to complete a lap extends the list and becomes
                        ' the reference for that lap. For example, with 3 entries and a car
                        ' finishing lap 4, one 0 is appended and index 3 takes this car's time.
                        ' Any laps skipped in between are left at 0.
                        Do While myLeaderTimeCrossingList.Count < myListOfCars.Item(iCarIndex).NumberOfLapsCompleted
                            myLeaderTimeCrossingList.Add(0)
                        Loop
                        myLeaderTimeCrossingList(myListOfCars.Item(iCarIndex).NumberOfLapsCompleted - 1) = myListOfCars.Item(iCarIndex).StartFinishElapsedTime
                        ' The car that sets the reference time for a lap is the lap leader, so its
                        ' gap and laps-behind are zero.
                        myGapToLeaderGenuineTime = 0
                        myNewNumberOfLapsLoggedForLeader = 0
                    Else
                        ' Example: the leader crossed lap 5 at 600.0 s (index 4) and the list has
                        ' 7 entries. A car completing lap 5 at 612.5 s gets a gap of 12.5 s and is
                        ' 7 - 5 = 2 laps behind.
                        myGapToLeaderGenuineTime = myListOfCars.Item(iCarIndex).StartFinishElapsedTime - myLeaderTimeCrossingList.Item(myListOfCars.Item(iCarIndex).NumberOfLapsCompleted - 1)
                        myNewNumberOfLapsLoggedForLeader = myLeaderTimeCrossingList.Count - myListOfCars.Item(iCarIndex).NumberOfLapsCompleted
                    End If

                    If iCarIndex > 0 Then
                        ' Both cars are compared at the same lap index, this car's laps - 1.
                        ' Example: this car has completed 5 laps, its time at index 4 is 603.2 s
                        ' and the car ahead's is 600.0 s, giving an interval of 3.2 s. Both time
                        ' lists need more than 4 entries for this to work.
                        If (myListOfCars.Item(iCarIndex).ListOfStartFinishElapsedTimes.Count > myListOfCars.Item(iCarIndex).NumberOfLapsCompleted - 1) And
                                (myListOfCars.Item(iCarIndex - 1).ListOfStartFinishElapsedTimes.Count > myListOfCars.Item(iCarIndex).NumberOfLapsCompleted - 1) And
                                (myListOfCars.Item(iCarIndex).NumberOfLapsCompleted > 0) And
                                (myListOfCars.Item(iCarIndex - 1).NumberOfLapsCompleted > 0) Then
                            ' Line them up on the same lap which should be the number of laps of this car.
                            myIntervalToCarBehindGenuine = myListOfCars.Item(iCarIndex).ListOfStartFinishElapsedTimes(myListOfCars.Item(iCarIndex).NumberOfLapsCompleted - 1) - myListOfCars.Item(iCarIndex - 1).ListOfStartFinishElapsedTimes(myListOfCars.Item(iCarIndex).NumberOfLapsCompleted - 1)
                        Else
                            ' Fallback when either car lacks a time for that lap: the latest
                            ' crossing times are subtracted directly, and they may come from
                            ' different laps.
                            myIntervalToCarBehindGenuine = myListOfCars.Item(iCarIndex).StartFinishElapsedTime - myListOfCars.Item(iCarIndex - 1).StartFinishElapsedTime
                        End If
                        ' The interval is also stored on the car ahead as its interval to the car
                        ' behind. The flag is True only for start/finish updates.
                        myListOfCars.Item(iCarIndex - 1).UpdateIntervalToCarBehindOverall(myIntervalToCarBehindGenuine, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                    Else
                        ' The leader has no car ahead, so its interval is 0.
                        myIntervalToCarBehindGenuine = 0
                    End If
                    myListOfCars.Item(iCarIndex).UpdateGapAndIntervalOverall(myGapToLeaderGenuineTime, myNewNumberOfLapsLoggedForLeader, myIntervalToCarBehindGenuine, gapUpdateType)
                    ' Nobody runs behind the last car, so its interval to the car behind is
                    ' cleared with the Double.MaxValue value.
                    If iCarIndex = myListOfCars.Count - 1 Then
                        ' Reset the interval for the car that's last behind.
                        myListOfCars.Item(iCarIndex).UpdateIntervalToCarBehindOverall(Double.MaxValue, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                    End If
                End If
            Else
                ' In WEC qualifying, gaps are only worked out when both this car and the leader at
                ' index 0 have a qualifying time below Double.MaxValue.
                If myIsWecQualiMode = True Then
                    If (myListOfCars.Item(iCarIndex).WecQualiTime < Double.MaxValue) And (myListOfCars.Item(0).WecQualiTime < Double.MaxValue) Then
                        myGapToLeaderGenuineTime = myListOfCars.Item(iCarIndex).WecQualiTime - myListOfCars.Item(0).WecQualiTime
                        If iCarIndex > 0 Then
                            If myListOfCars.Item(iCarIndex - 1).WecQualiTime < Double.MaxValue Then
                                ' The interval is recalculated only when the car ahead also has a
                                ' qualifying time.
                                myIntervalToCarBehindGenuine = myListOfCars.Item(iCarIndex).WecQualiTime - myListOfCars.Item(iCarIndex - 1).WecQualiTime
                            End If

                            ' Passes the leader's qualifying time so the car can work out what it
                            ' needs for pole; the leader itself is given 0.
                            myListOfCars.Item(iCarIndex).CalculateTimeRequiredForWECPole(myListOfCars.Item(0).WecQualiTime)

                            myListOfCars.Item(iCarIndex - 1).UpdateIntervalToCarBehindOverall(myIntervalToCarBehindGenuine, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                        Else
                            myIntervalToCarBehindGenuine = 0
                            myListOfCars.Item(iCarIndex).CalculateTimeRequiredForWECPole(0)
                        End If
                        ' Non-race gaps are always sent as AtStartFinish with 0 laps behind,
                        ' whatever gapUpdateType is. The interval flag on the car ahead still
                        ' follows gapUpdateType.
                        myListOfCars.Item(iCarIndex).UpdateGapAndIntervalOverall(myGapToLeaderGenuineTime, 0, myIntervalToCarBehindGenuine, Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish)
                        If iCarIndex = myListOfCars.Count - 1 Then
                            ' Reset the interval for the car that's last behind.
                            myListOfCars.Item(iCarIndex).UpdateIntervalToCarBehindOverall(Double.MaxValue, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                        End If
                    End If

                Else
                    ' Other sessions use best lap. Example: the leader has 90.100, index 1 has
                    ' 90.800 and index 2 has 91.350. Index 2 then gets a gap of 1.250 and an
                    ' interval of 0.550.
                    If (myListOfCars.Item(iCarIndex).BestLap < Double.MaxValue) And (myListOfCars.Item(0).BestLap < Double.MaxValue) Then
                        myGapToLeaderGenuineTime = myListOfCars.Item(iCarIndex).BestLap - myListOfCars.Item(0).BestLap
                        If iCarIndex > 0 Then
                            If myListOfCars.Item(iCarIndex - 1).BestLap < Double.MaxValue Then
                                myIntervalToCarBehindGenuine = myListOfCars.Item(iCarIndex).BestLap - myListOfCars.Item(iCarIndex - 1).BestLap
                            End If
                            myListOfCars.Item(iCarIndex - 1).UpdateIntervalToCarBehindOverall(myIntervalToCarBehindGenuine, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                        Else
                            myIntervalToCarBehindGenuine = 0
                        End If
                        myListOfCars.Item(iCarIndex).UpdateGapAndIntervalOverall(myGapToLeaderGenuineTime, 0, myIntervalToCarBehindGenuine, Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish)
                        If iCarIndex = myListOfCars.Count - 1 Then
                            ' Reset the interval for the car that's last behind.
                            myListOfCars.Item(iCarIndex).UpdateIntervalToCarBehindOverall(Double.MaxValue, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                        End If
                    End If
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies a tyre change to the car in myListOfAllCars with the matching CarID. If that car is
    ''' not on an in-lap, it queues a StintTyresUIUpdateMessage and returns a database record
    ''' listing all four tyres (front-left, front-right, rear-left, rear-right) for its current
    ''' stint. It returns Nothing when no car matches or the matching car is on an in-lap, so
    ''' callers must check for Nothing.
    ''' </summary>
    Public Function HandleStintTyresMessage(ByVal aMessage As GalveZa.Core.Definitions.Communication.Messages.StintTyresMessage) As Definitions.UIUpdate.Database.DbStintTyreMessage
        For Each iCar As CarDataItem In myListOfAllCars
            If iCar.CarID = aMessage.CarID Then
                ' The stint ID and stint index both come from the car's current stint, so the tyre
                ' set is attached to the stint being run now.
                Dim myCurrentStintID As Guid = iCar.GetCurrentStintID()
                Dim myCurrentStint As Stint = iCar.GetCurrentStint()
                ' The driver is not currently in the pits so can change tyres now
                If iCar.IsInLap = False Then
                    ' The empty Guid array and Guid.Empty are passed as they stand; myUIControlID
                    ' marks which control the update came from.
                    myUIUpdateManager.EnqueueMessageToBothQueues(New Core.Definitions.UIUpdate.Implementations.Messages.StintTyresUIUpdateMessage(aMessage.CarID, myCurrentStintID, myCurrentStint.StintIndex, aMessage.StintTyreSet, Guid.Empty, myUIControlID, New Guid() {}))
                    ' The returned record is built directly from the message's tyre set, taking
                    ' each tyre's ID, type, new flag and lifetime age in FL, FR, RL, RR order.
                    Return New Core.Definitions.UIUpdate.Database.DbStintTyreMessage(myCurrentStintID, aMessage.StintTyreSet.FLTyre.TyreID, aMessage.StintTyreSet.FLTyre.TyreType, aMessage.StintTyreSet.FLTyre.IsNew, aMessage.StintTyreSet.FLTyre.AgeLifetime,
                                                                                     aMessage.StintTyreSet.FRTyre.TyreID, aMessage.StintTyreSet.FRTyre.TyreType, aMessage.StintTyreSet.FRTyre.IsNew, aMessage.StintTyreSet.FRTyre.AgeLifetime,
                                                                                     aMessage.StintTyreSet.RLTyre.TyreID, aMessage.StintTyreSet.RLTyre.TyreType, aMessage.StintTyreSet.RLTyre.IsNew, aMessage.StintTyreSet.RLTyre.AgeLifetime,
                                                                                     aMessage.StintTyreSet.RRTyre.TyreID, aMessage.StintTyreSet.RRTyre.TyreType, aMessage.StintTyreSet.RRTyre.IsNew, aMessage.StintTyreSet.RRTyre.AgeLifetime)
                End If
            End If
        Next
        ' Reached when no car matched, or when the only matching car is on an in-lap.
        Return Nothing
    End Function


    ''' <summary>
    ''' Overload that recomputes race gaps for every car with at least one completed lap, not just
    ''' one triggering car. Leader times are read from and written into aListOfLeaderSFTimes instead
    ''' of the shared field. Because List(Of Double) is a reference type, the padding and
    ''' assignments below change the caller's list.
    ''' </summary>
    Private Sub UpdateCarPositionAndInterval(ByVal aListOfLeaderSFTimes As List(Of Double), ByVal gapUpdateType As BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType)

        Dim myNewNumberOfLapsLoggedForLeader As Integer = 0
        Dim myGapToLeaderGenuineTime As Double = Double.MaxValue
        Dim myIntervalToCarBehindGenuine As Double = Double.MaxValue

        For iCarIndex As Integer = 0 To myListOfCars.Count - 1
            If iCarIndex = 0 Then
                Dim myLeader As CarDataItem = myListOfCars.Item(iCarIndex)
                Dim myLeaderPosition As Integer = myLeader.Position
            End If
            ' The third argument is False because no single car triggered this pass.
            If myListOfCars.Item(iCarIndex).UpdateOverallPosition(iCarIndex + 1, True, False, mySessionInfo.CurrentSessionIdString, False) = True Then

                ' The position has been updated for this driver so we need to send an update message to tell the UI
                myUIUpdateManager.EnqueueMessageToBothQueues(
                    New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage(
                        myListOfCars.Item(iCarIndex).CarID,
                        Guid.Empty,
                        myListOfCars.Item(iCarIndex).Position,
                        BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage.PositionType.Overall,
                        BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap,
                        myListOfCars.Item(iCarIndex).NumberOfPositionsGainedLastLapOverall))

            End If

            If myIsRaceMode = True Then

                ' Unlike the single-car overload, every car that has crossed the line at least
                ' once is processed here.
                If myListOfCars.Item(iCarIndex).NumberOfLapsCompleted > 0 Then
                    ' This car has crossed the line so calculate its position
                    ' Add leader times until the number of laps is the same as the car just updated
                    If aListOfLeaderSFTimes.Count < myListOfCars.Item(iCarIndex).NumberOfLapsCompleted Then

                        ' Cars are visited in ranking order, so index 0 extends the list to its
                        ' own lap count first and later cars normally compare against its times.
                        ' Example: an empty list and a leader with 3 laps gives [0, 0,
                        ' leaderTime].
                        Do While aListOfLeaderSFTimes.Count < myListOfCars.Item(iCarIndex).NumberOfLapsCompleted
                            aListOfLeaderSFTimes.Add(0)
                        Loop
                        aListOfLeaderSFTimes(myListOfCars.Item(iCarIndex).NumberOfLapsCompleted - 1) = myListOfCars.Item(iCarIndex).StartFinishElapsedTime
                        myGapToLeaderGenuineTime = 0
                        myNewNumberOfLapsLoggedForLeader = 0
                    Else
                        ' Same arithmetic as the single-car case. A car on lap 8 against a
                        ' 10-entry list is 2 laps behind, and its gap is its time minus entry 7.
                        myGapToLeaderGenuineTime = myListOfCars.Item(iCarIndex).StartFinishElapsedTime - aListOfLeaderSFTimes.Item(myListOfCars.Item(iCarIndex).NumberOfLapsCompleted - 1)
                        myNewNumberOfLapsLoggedForLeader = aListOfLeaderSFTimes.Count - myListOfCars.Item(iCarIndex).NumberOfLapsCompleted
                    End If

                    If iCarIndex > 0 Then
                        ' Same-lap interval check, as in the single-car version: both cars need a
                        ' time at index laps - 1.
                        If (myListOfCars.Item(iCarIndex).ListOfStartFinishElapsedTimes.Count > myListOfCars.Item(iCarIndex).NumberOfLapsCompleted - 1) And
                                (myListOfCars.Item(iCarIndex - 1).ListOfStartFinishElapsedTimes.Count > myListOfCars.Item(iCarIndex).NumberOfLapsCompleted - 1) And
                                (myListOfCars.Item(iCarIndex).NumberOfLapsCompleted > 0) And
                                (myListOfCars.Item(iCarIndex - 1).NumberOfLapsCompleted > 0) Then
                            ' Line them up on the same lap which should be the number of laps of this car.
                            myIntervalToCarBehindGenuine = myListOfCars.Item(iCarIndex).ListOfStartFinishElapsedTimes(myListOfCars.Item(iCarIndex).NumberOfLapsCompleted - 1) - myListOfCars.Item(iCarIndex - 1).ListOfStartFinishElapsedTimes(myListOfCars.Item(iCarIndex).NumberOfLapsCompleted - 1)
                        Else
                            myIntervalToCarBehindGenuine = myListOfCars.Item(iCarIndex).StartFinishElapsedTime - myListOfCars.Item(iCarIndex - 1).StartFinishElapsedTime
                        End If
                        myListOfCars.Item(iCarIndex - 1).UpdateIntervalToCarBehindOverall(myIntervalToCarBehindGenuine, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                    Else
                        myIntervalToCarBehindGenuine = 0
                    End If
                    myListOfCars.Item(iCarIndex).UpdateGapAndIntervalOverall(myGapToLeaderGenuineTime, myNewNumberOfLapsLoggedForLeader, myIntervalToCarBehindGenuine, gapUpdateType)
                    If iCarIndex = myListOfCars.Count - 1 Then
                        ' Reset the interval for the car that's last behind.
                        myListOfCars.Item(iCarIndex).UpdateIntervalToCarBehindOverall(Double.MaxValue, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                    End If
                End If
            Else
                ' WEC qualifying branch, with gaps and intervals based on WecQualiTime as in the
                ' single-car overload.
                If myIsWecQualiMode = True Then
                    If (myListOfCars.Item(iCarIndex).WecQualiTime < Double.MaxValue) And (myListOfCars.Item(0).WecQualiTime < Double.MaxValue) Then
                        myGapToLeaderGenuineTime = myListOfCars.Item(iCarIndex).WecQualiTime - myListOfCars.Item(0).WecQualiTime
                        If iCarIndex > 0 Then
                            If myListOfCars.Item(iCarIndex - 1).WecQualiTime < Double.MaxValue Then
                                myIntervalToCarBehindGenuine = myListOfCars.Item(iCarIndex).WecQualiTime - myListOfCars.Item(iCarIndex - 1).WecQualiTime
                            End If

                            myListOfCars.Item(iCarIndex).CalculateTimeRequiredForWECPole(myListOfCars.Item(0).WecQualiTime)

                            myListOfCars.Item(iCarIndex - 1).UpdateIntervalToCarBehindOverall(myIntervalToCarBehindGenuine, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                        Else
                            myIntervalToCarBehindGenuine = 0
                            myListOfCars.Item(iCarIndex).CalculateTimeRequiredForWECPole(0)
                        End If
                        myListOfCars.Item(iCarIndex).UpdateGapAndIntervalOverall(myGapToLeaderGenuineTime, 0, myIntervalToCarBehindGenuine, Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish)

                    End If

                Else
                    ' Best-lap branch for other sessions, matching the single-car overload.
                    If (myListOfCars.Item(iCarIndex).BestLap < Double.MaxValue) And (myListOfCars.Item(0).BestLap < Double.MaxValue) Then
                        myGapToLeaderGenuineTime = myListOfCars.Item(iCarIndex).BestLap - myListOfCars.Item(0).BestLap
                        If iCarIndex > 0 Then
                            If myListOfCars.Item(iCarIndex - 1).BestLap < Double.MaxValue Then
                                myIntervalToCarBehindGenuine = myListOfCars.Item(iCarIndex).BestLap - myListOfCars.Item(iCarIndex - 1).BestLap
                            End If
                            myListOfCars.Item(iCarIndex - 1).UpdateIntervalToCarBehindOverall(myIntervalToCarBehindGenuine, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                        Else
                            myIntervalToCarBehindGenuine = 0
                        End If
                        myListOfCars.Item(iCarIndex).UpdateGapAndIntervalOverall(myGapToLeaderGenuineTime, 0, myIntervalToCarBehindGenuine, Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish)
                        If iCarIndex = myListOfCars.Count - 1 Then
                            ' Reset the interval for the car that's last behind.
                            myListOfCars.Item(iCarIndex).UpdateIntervalToCarBehindOverall(Double.MaxValue, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                        End If
                    End If

                End If

            End If
        Next
    End Sub
    ''' <summary>
    ''' Sector-level version of the overall gap calculation, run when a car crosses a sector line
    ''' during a race. It returns early outside race mode, before corrected session time is
    ''' positive, or when no leader list exists yet for the sector just left. Gaps are measured
    ''' against myLeaderSectorCrossingList, which is indexed first by sector and then by lap.
    ''' </summary>
    Private Sub UpdateCarPositionAndInterval_Sector(ByVal aCarJustUpdated As CarDataItem)
        If myIsRaceMode = False Then Exit Sub
        If mySessionInfo.GetCorrectedSessionTime <= 0 Then Exit Sub

        Dim myNewNumberOfLapsLoggedForLeader As Integer = 0
        Dim myGapToLeaderGenuineTime As Double = Double.MaxValue
        Dim myIntervalToCarBehindGenuine As Double = Double.MaxValue

        ' Example: a car leaving sector 2 needs at least 3 sector lists; otherwise there is
        ' nothing to compare against yet.
        If myLeaderSectorCrossingList.Count < aCarJustUpdated.PreviousSectorIndex + 1 Then
            Exit Sub
        End If


        For iCarIndex As Integer = 0 To myListOfCars.Count - 1
            If iCarIndex = 0 Then
                Dim myLeader As CarDataItem = myListOfCars.Item(iCarIndex)
                Dim myLeaderPosition As Integer = myLeader.Position
            End If
            ' Unlike the lap versions, the second argument is False, the location is Sector and
            ' positions gained is sent as Integer.MaxValue.
            If myListOfCars.Item(iCarIndex).UpdateOverallPosition(iCarIndex + 1, False, False, mySessionInfo.CurrentSessionIdString, False) = True Then

                ' The position has been updated for this driver so we need to send an update message to tell the UI
                myUIUpdateManager.EnqueueMessageToBothQueues(
                    New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage(
                        myListOfCars.Item(iCarIndex).CarID,
                        Guid.Empty,
                        myListOfCars.Item(iCarIndex).Position,
                        BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage.PositionType.Overall,
                        BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage.PositionUpdateLocationEnum.Sector,
                        Integer.MaxValue))

            End If

            ' NumberOfLapsCompleted + 1 is the lap in progress, so this test passes for any
            ' non-negative lap count, including sector crossings on the first lap.
            If myIsRaceMode = True AndAlso (myListOfCars.Item(iCarIndex).CarID = aCarJustUpdated.CarID) AndAlso (myListOfCars.Item(iCarIndex).NumberOfLapsCompleted + 1) > 0 Then
                ' This car has crossed the line so calculate its position
                ' Add leader times until the number of laps is the same as the car just updated
                If myLeaderSectorCrossingList(aCarJustUpdated.PreviousSectorIndex).Count < myListOfCars.Item(iCarIndex).NumberOfLapsCompleted + 1 OrElse _
                    (myLeaderSectorCrossingList(aCarJustUpdated.PreviousSectorIndex)(myListOfCars.Item(iCarIndex).NumberOfLapsCompleted + 1 - 1) <= 0 Or _
                     myListOfCars.Item(iCarIndex).Position = 1) Then

                    Do While myLeaderSectorCrossingList(aCarJustUpdated.PreviousSectorIndex).Count < myListOfCars.Item(iCarIndex).NumberOfLapsCompleted + 1
                        myLeaderSectorCrossingList(aCarJustUpdated.PreviousSectorIndex).Add(0)
                    Loop
                    ' Records the car's total elapsed time at this sector crossing as the
                    ' reference for that sector and lap.
                    myLeaderSectorCrossingList(aCarJustUpdated.PreviousSectorIndex)(myListOfCars.Item(iCarIndex).NumberOfLapsCompleted + 1 - 1) = myListOfCars.Item(iCarIndex).ElapsedTime
                    myGapToLeaderGenuineTime = 0
                Else
                    ' The gap is the difference in elapsed time at the same sector line on the
                    ' same lap.
                    myGapToLeaderGenuineTime = myListOfCars.Item(iCarIndex).ElapsedTime - myLeaderSectorCrossingList(aCarJustUpdated.PreviousSectorIndex)(myListOfCars.Item(iCarIndex).NumberOfLapsCompleted + 1 - 1)
                    ' Laps behind uses the start/finish list, minus one when the leader's current
                    ' sector index is lower than this car's. Example: 10 start/finish entries and
                    ' 8 completed laps gives 2. If the leader is in sector 0 while this car is in
                    ' sector 2, that becomes 1.
                    myNewNumberOfLapsLoggedForLeader = myLeaderTimeCrossingList.Count - myListOfCars.Item(iCarIndex).NumberOfLapsCompleted
                    If myListOfCars(0).CurrentSectorIndex < myListOfCars(iCarIndex).CurrentSectorIndex Then
                        myNewNumberOfLapsLoggedForLeader -= 1
                    End If
                End If

                If iCarIndex > 0 Then
                    Dim myCarAheadSectorTime As Double = myListOfCars(iCarIndex - 1).GetSectorCrossingElapsedTime(myListOfCars(iCarIndex).PreviousSectorIndex, myListOfCars(iCarIndex).NumberOfLapsCompleted + 1)
                    Dim myCarSectorTime As Double = myListOfCars(iCarIndex).GetSectorCrossingElapsedTime(myListOfCars(iCarIndex).PreviousSectorIndex, myListOfCars(iCarIndex).NumberOfLapsCompleted + 1)

                    ' The interval compares both cars' crossing times at this car's previous
                    ' sector on this car's current lap (laps + 1).
                    myIntervalToCarBehindGenuine = myListOfCars(iCarIndex).GetSectorCrossingElapsedTime(myListOfCars(iCarIndex).PreviousSectorIndex, myListOfCars(iCarIndex).NumberOfLapsCompleted + 1) - myListOfCars(iCarIndex - 1).GetSectorCrossingElapsedTime(myListOfCars(iCarIndex).PreviousSectorIndex, myListOfCars(iCarIndex).NumberOfLapsCompleted + 1)

                    ' False because this interval comes from a sector crossing, not the
                    ' start/finish line.
                    myListOfCars.Item(iCarIndex - 1).UpdateIntervalToCarBehindOverall(myIntervalToCarBehindGenuine, False)
                Else
                    myIntervalToCarBehindGenuine = 0
                End If
                ' Sent as AtSectorCrossing so the car can tell it apart from a start/finish
                ' update.
                myListOfCars.Item(iCarIndex).UpdateGapAndIntervalOverall(myGapToLeaderGenuineTime, myNewNumberOfLapsLoggedForLeader, myIntervalToCarBehindGenuine, Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtSectorCrossing)
                If iCarIndex = myListOfCars.Count - 1 Then
                    ' Reset the interval for the car that's last behind.
                    myListOfCars.Item(iCarIndex).UpdateIntervalToCarBehindOverall(Double.MaxValue, False)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recalculates class positions, gaps and intervals for the category of the car just updated.
    ''' That category's competitor list is sorted in place with myScoreboardSorter and then numbered
    ''' from 1. Race gaps to the class leader come from the category item, and the other modes use
    ''' WecQualiTime or BestLap relative to index 0 of the sorted class list.
    ''' </summary>
    Private Sub UpdateCarClassPositionAndInterval(ByVal aCarJustUpdated As CarDataItem, ByVal gapUpdateType As BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType)

        Dim myNewNumberOfLapsLoggedForLeader As Integer = 0
        Dim myGapToLeaderGenuineTime As Double = Double.MaxValue
        Dim myIntervalToCarBehindGenuine As Double = Double.MaxValue

        For Each myCategoryCorrelationItem As Core.CategoryCorrelationItem In myCategoryCorrelationList
            If myCategoryCorrelationItem.CategoryID = aCarJustUpdated.CurrentCategoryID Then
                ' Sorting first makes index 0 the class leader, so every position and gap below
                ' depends on this order.
                myCategoryCorrelationItem.ListOfCompetitors.Sort(myScoreboardSorter)

                For iCarIndex As Integer = 0 To myCategoryCorrelationItem.ListOfCompetitors.Count - 1
                    If iCarIndex = 0 Then
                        ' After sorting, if the first car was not already first in class,
                        ' ClassLeaderChanged is raised; this routine never sets it back to False.
                        If myCategoryCorrelationItem.ListOfCompetitors(iCarIndex).PositionInClass = 1 Then
                        Else
                            ClassLeaderChanged = True
                        End If
                    End If

                    ' This check runs before UpdateClassPosition, so it compares against the old
                    ' class position. Reversing the two calls would stop class position change
                    ' messages from ever being sent.
                    If myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).PositionInClass <> iCarIndex + 1 Then
                        myUIUpdateManager.EnqueueMessageToBothQueues(
                            New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage(
                            myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).CarID,
                            Guid.Empty,
                            iCarIndex + 1,
                            BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage.PositionType.Category,
                            BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap,
                            Integer.MaxValue))
                    End If

                    myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).UpdateClassPosition(iCarIndex + 1, mySessionInfo.CurrentSessionIdString)

                    If myIsRaceMode = True Then

                        If (myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).CarID = aCarJustUpdated.CarID) AndAlso myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).NumberOfLapsCompleted > 0 Then
                            ' This car has crossed the line so calculate its position
                            myGapToLeaderGenuineTime = myCategoryCorrelationItem.GetGapToClassLeader(aCarJustUpdated.StartFinishElapsedTime, aCarJustUpdated.NumberOfLapsCompleted)

                            ' Example: the class leader has 42 laps and this car has 40, so it is
                            ' 2 laps behind in class.
                            myNewNumberOfLapsLoggedForLeader = myCategoryCorrelationItem.ListOfCompetitors.Item(0).NumberOfLapsCompleted - myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).NumberOfLapsCompleted

                            If iCarIndex > 0 Then
                                ' Same-lap interval within the class: both cars need a
                                ' start/finish time at index laps - 1, otherwise the latest times
                                ' are subtracted.
                                If (myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).ListOfStartFinishElapsedTimes.Count > myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).NumberOfLapsCompleted - 1) And
                                        (myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex - 1).ListOfStartFinishElapsedTimes.Count > myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).NumberOfLapsCompleted - 1) And
                                        (myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).NumberOfLapsCompleted > 0) And
                                        (myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex - 1).NumberOfLapsCompleted > 0) Then
                                    ' Line them up on the same lap which should be the number of laps of this car.
                                    myIntervalToCarBehindGenuine = myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).ListOfStartFinishElapsedTimes(myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).NumberOfLapsCompleted - 1) - myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex - 1).ListOfStartFinishElapsedTimes(myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).NumberOfLapsCompleted - 1)
                                Else
                                    myIntervalToCarBehindGenuine = myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).StartFinishElapsedTime - myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex - 1).StartFinishElapsedTime
                                End If
                                ' The class interval is stored on the class car ahead as its
                                ' interval to the car behind.
                                myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex - 1).UpdateIntervalToCarBehindClass(myIntervalToCarBehindGenuine, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                            Else
                                myIntervalToCarBehindGenuine = 0
                            End If
                            myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).UpdateGapAndIntervalCategory(myGapToLeaderGenuineTime, myNewNumberOfLapsLoggedForLeader, myIntervalToCarBehindGenuine, gapUpdateType)
                            ' The last car in the class has no one behind, so its class interval
                            ' is cleared with Double.MaxValue.
                            If iCarIndex = myCategoryCorrelationItem.ListOfCompetitors.Count - 1 Then
                                ' Reset the interval for the car that's last behind.
                                myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).UpdateIntervalToCarBehindClass(Double.MaxValue, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                            End If

                        End If
                    Else
                        ' Class WEC qualifying gaps are based on WecQualiTime relative to the
                        ' class leader at index 0.
                        If myIsWecQualiMode = True Then
                            If (myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).WecQualiTime < Double.MaxValue) And (myCategoryCorrelationItem.ListOfCompetitors.Item(0).WecQualiTime < Double.MaxValue) Then
                                myGapToLeaderGenuineTime = myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).WecQualiTime - myCategoryCorrelationItem.ListOfCompetitors.Item(0).WecQualiTime
                                If iCarIndex > 0 Then
                                    If myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex - 1).WecQualiTime < Double.MaxValue Then
                                        myIntervalToCarBehindGenuine = myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).WecQualiTime - myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex - 1).WecQualiTime
                                    End If
                                    ' The class pole target is based on the class leader's
                                    ' qualifying time; the class leader itself is given 0.
                                    myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).CalculateTimeRequiredForWECPole_Category(myCategoryCorrelationItem.ListOfCompetitors.Item(0).WecQualiTime)
                                    myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex - 1).UpdateIntervalToCarBehindClass(myIntervalToCarBehindGenuine, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                                Else
                                    myIntervalToCarBehindGenuine = 0
                                    myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).CalculateTimeRequiredForWECPole_Category(0)
                                End If
                                ' As in the overall routines, non-race class gaps are sent as
                                ' AtStartFinish with 0 laps behind.
                                myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).UpdateGapAndIntervalCategory(myGapToLeaderGenuineTime, 0, myIntervalToCarBehindGenuine, Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish)
                                If iCarIndex = myCategoryCorrelationItem.ListOfCompetitors.Count - 1 Then
                                    ' Reset the interval for the car that's last behind.
                                    myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).UpdateIntervalToCarBehindClass(Double.MaxValue, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                                End If
                            End If
                        Else
                            ' Class best-lap gaps for other sessions. Example: a class leader on
                            ' 95.000 and a car on 96.200 gives a gap of 1.200.
                            If (myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).BestLap < Double.MaxValue) And (myCategoryCorrelationItem.ListOfCompetitors.Item(0).BestLap < Double.MaxValue) Then
                                myGapToLeaderGenuineTime = myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).BestLap - myCategoryCorrelationItem.ListOfCompetitors.Item(0).BestLap
                                If iCarIndex > 0 Then
                                    If myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex - 1).BestLap < Double.MaxValue Then
                                        myIntervalToCarBehindGenuine = myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).BestLap - myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex - 1).BestLap
                                    End If
                                    myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex - 1).UpdateIntervalToCarBehindClass(myIntervalToCarBehindGenuine, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                                Else
                                    myIntervalToCarBehindGenuine = 0
                                End If
                                myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).UpdateGapAndIntervalCategory(myGapToLeaderGenuineTime, 0, myIntervalToCarBehindGenuine, Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish)
                                If iCarIndex = myCategoryCorrelationItem.ListOfCompetitors.Count - 1 Then
                                    ' Reset the interval for the car that's last behind.
                                    myCategoryCorrelationItem.ListOfCompetitors.Item(iCarIndex).UpdateIntervalToCarBehindClass(Double.MaxValue, (gapUpdateType = Core.Definitions.UIUpdate.Implementations.Messages.eGapUpdateType.AtStartFinish))
                                End If
                            End If
                        End If

                    End If
                Next

            End If
        Next
    End Sub


#End Region


End Class
