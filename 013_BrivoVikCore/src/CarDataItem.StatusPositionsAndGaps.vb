Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.DAL.Models

Partial Public Class CarDataItem
    Implements ISelectStatementReceiver

#Region " Getters / Setters "


#End Region

    ''' <summary>
    ''' Updates the current percentage for the percentage best laps. 
    ''' </summary>
    ''' <param name="newPercentage"></param>
    Public Sub UpdatePercentageForXPercentBestLaps(newPercentage As Integer)
        myXPercentBestLapsAverageManager.UpdatePercentageForXPercentBestLaps(newPercentage, myNumberOfLapsCompleted)

        If myXPercentBestLapsAverageManager.WaitingForDatabase Then
            ' The average is pushed here only while the manager still waits for the database, with
            ' the boolean argument False.
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, myXPercentBestLapsAverageManager.Average, myXPercentBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", False, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, eCompetitorLevel.Car, "", myXPercentBestLapsAverageManager.WorstValue))
        End If

        For Each lDriverData As DriverDataItem In myListOfDrivers
            ' Each driver is trimmed against its own lap count. The car, the sectors and the speed
            ' traps use the car's completed laps.
            lDriverData.UpdateNumberOfBestPercentLapsToKeep(newPercentage, lDriverData.NumberOfLaps)
        Next

        For Each lSectorInfo As SectorTimeInfo In mySectorInfoList
            lSectorInfo.UpdatePercentageForXPercentBestLaps(newPercentage, myNumberOfLapsCompleted)
        Next

        For Each lSectorInfo As SectorTimeInfo In myNonTrackSectorInfoList
            lSectorInfo.UpdatePercentageForXPercentBestLaps(newPercentage, myNumberOfLapsCompleted)
        Next

        For Each lSpeedTrap In mySpeedTrapList
            lSpeedTrap.UpdatePercentageForXPercentBestLaps(newPercentage, myNumberOfLapsCompleted)
        Next

    End Sub

    ''' <summary>
    ''' Handles the moving average update event from the movinglaptime manager and sends out update messages to the UI managers
    ''' </summary>
    ''' <param name="aComponentName"></param>
    ''' <param name="aNewAverage"></param>
    Private Sub HandleMovingAverageUpdate(aComponentName As String, aNewAverage As Double)
        Select Case aComponentName
            Case "Lap"
                ' Double.MaxValue marks "no average yet". It and non-positive values are not sent.
                ' Component names other than "Lap" are ignored.
                If aNewAverage < Double.MaxValue And aNewAverage > 0 Then
                    myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, aNewAverage, 1, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", Not myMovingLaptimeAverageManager.WaitingForDatabase And aNewAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage, eCompetitorLevel.Car, "", myMovingLaptimeAverageManager.WorstValue))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Updates the quantities that are used in the moving average calculation
    ''' </summary>
    ''' <param name="newTotalWindowSize"></param>
    ''' <param name="newBestWindowSize"></param>
    Public Sub UpdateMovingLaptimeAverageQuantities(newTotalWindowSize As Integer, newBestWindowSize As Integer)
        myMovingLaptimeAverageManager.UpdateMovingLaptimeAverageQuantities(newTotalWindowSize, newBestWindowSize)

        If myMovingLaptimeAverageManager.WaitingForDatabase Then
            ' Unlike the percentage update, this does not pass the new quantities on to the
            ' drivers.
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, myMovingLaptimeAverageManager.Average, 1, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", False, XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage, eCompetitorLevel.Car, "", myMovingLaptimeAverageManager.WorstValue))
        End If

        For Each lSectorInfo As SectorTimeInfo In mySectorInfoList
            lSectorInfo.UpdateMovingLaptimeAverageQuantities(newTotalWindowSize, newBestWindowSize)
        Next

        For Each lSectorInfo As SectorTimeInfo In myNonTrackSectorInfoList
            lSectorInfo.UpdateMovingLaptimeAverageQuantities(newTotalWindowSize, newBestWindowSize)
        Next

        For Each lSpeedTrap In mySpeedTrapList
            lSpeedTrap.UpdateMovingLaptimeAverageQuantities(newTotalWindowSize, newBestWindowSize)
        Next
    End Sub

    ''' <summary>
    ''' Updates the status.
    ''' </summary>
    ''' <param name="status">The status that is going to be applied</param>
    ''' <param name="sessionTime">The sessiontime which is the time that the session has been running and excludes any time when in the pitlane. Adjust for synchronization if needed.</param>
    ''' <param name="timeOfDay">The elapsed seconds from midnight. The purpose of this is that it can be used for setting times when to reset sectortimes and thus survives a reset iof the session.</param>
    ''' <remarks>Sectors are only reset when they are crossed. For those sectors that arent crossed the sector times are kept for the whole session unless another laptime comes in. This affects the way the sectors are cleared and also the display of the sync sectors.</remarks>
    Public Sub UpdateStatus(status As Integer, sessionTime As Double, timeOfDay As Double)
        ' Status values 10 and 11 leave the status, the finish time and the UI untouched, and no
        ' message is queued.
        If status = 11 OrElse status = 10 Then
            Exit Sub
        End If
        ' CType does not check the value, so any other integer is stored even if eCarStatus has no
        ' member for it.
        myCurrentStatus = CType(status, eCarStatus)
        If myCurrentStatus = eCarStatus.Finished Then
            If Not myFinishedElapsedTime.HasValue Then
                ' The finish time is captured only on the first Finished status, and repeats do
                ' not move it. A sessionTime of 0 or less falls back to myCurrentElapsedTime.
                myFinishedElapsedTime = If(sessionTime > 0, sessionTime, myCurrentElapsedTime)
            End If
        End If

        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New CarStatusUIUpdateMessage(myCarID, Guid.Empty, myCurrentStatus, sessionTime, timeOfDay))
    End Sub
    ''' <summary>
    ''' When iracing gets a box or retires on the pace lap it will first send finished status. this will then need to be resetted to nonstarted
    ''' </summary>
    ''' <param name="sessionTime"></param>
    Public Sub SetCarToNotFinished(sessionTime As Double, timeOfDay As Double)
        ' This is cleared so that the next Finished status records a new finish time. Status 0 is
        ' then applied through the normal path, which also queues the UI message.
        myFinishedElapsedTime = Nothing
        UpdateStatus(0, sessionTime, timeOfDay)
    End Sub

    ''' <summary>
    ''' Updates the current red track status record
    ''' </summary>
    ''' <param name="trackStatusRecord">The new track status record</param>
    Public Sub UpdateCurrentRedTrackStatusRecord(trackStatusRecord As CurrentTrackStatusRecord)
        ' Find the track status records that matches this red status record
        Dim matchingRedStatusRecord As CurrentTrackStatusRecord = myListOfRedTrackStatusses.FirstOrDefault(Function(x) x.SessionID.Equals(trackStatusRecord.SessionID) AndAlso x.ID.Equals(trackStatusRecord.ID))

        ' Records are matched on SessionID and RecordID. For a known record only EndTime is
        ' copied. An unknown record is added as the same object the caller passed in.
        If matchingRedStatusRecord IsNot Nothing Then
            ' Update the  end time of track status record, finished yes or no
            matchingRedStatusRecord.EndTime = trackStatusRecord.EndTime
        Else
            ' Add the new track status record to the list
            myListOfRedTrackStatusses.Add(trackStatusRecord)
        End If
    End Sub

    ''' <summary>
    ''' Updates the current red track status record
    ''' </summary>
    ''' <param name="trackStatusRecords">The new track status record</param>
    Public Sub UpdateRedTrackStatusRecords(trackStatusRecords As List(Of CurrentTrackStatusRecord))

        ' Only keep the red flags and add all red track status
        myListOfRedTrackStatusses.Clear()

        ' The list is replaced, not merged. Non-red records are dropped, and empty input leaves no
        ' red periods.
        myListOfRedTrackStatusses.AddRange(From x In trackStatusRecords Where x.TrackStatus = eTrackStatus.FlagRed)
    End Sub

    ''' <summary>
    '''Clear all red status records. This does not call the database
    ''' </summary>
    Public Sub ClearRedTrackStatusRecords()

        myListOfRedTrackStatusses.Clear()
    End Sub

    ''' <summary>
    ''' Returns the Red status time for the given stint
    ''' </summary>
    ''' <param name="aStint">The stint of which the red time is calculated</param>
    ''' <returns>The red status time for the given stint</returns>
    Private Function GetRedTimeForStint(aStint As Stint) As Double
        ' The stint's EndTime is used here, not the corrected end time that GetStintDrivingTime
        ' subtracts from. The result is in the same units as the record and stint times.
        Dim totalRedTime As Double = 0

        ' Sort out red status records start and end times are checked if they overlap a stint.
        ' An overlap can occur in the case that start or end of the stint lay somewhere within the track status start and end
        For Each lTrackStatusRecord In myListOfRedTrackStatusses
            ' A red period is counted only by how it overlaps the stint's own StartTime and
            ' EndTime. For a stint from 100 to 500, a red from 450 to 600 adds 50 (cut at the
            ' stint end), a red from 200 to 300 adds 100, and a red from 50 to 150 adds 50 through
            ' the ElseIf branch (cut at the stint start).
            If lTrackStatusRecord.StartTime >= aStint.StartTime AndAlso lTrackStatusRecord.StartTime < aStint.EndTime Then
                If lTrackStatusRecord.EndTime <= aStint.EndTime Then
                    totalRedTime += lTrackStatusRecord.EndTime - lTrackStatusRecord.StartTime
                Else
                    totalRedTime += aStint.EndTime - lTrackStatusRecord.StartTime
                End If

            ElseIf lTrackStatusRecord.EndTime <= aStint.EndTime AndAlso lTrackStatusRecord.EndTime > aStint.StartTime Then
                ' This branch covers a red that started before the stint and ended inside it. A
                ' red that both starts before and ends after the stint is handled below and adds
                ' the whole stint.
                totalRedTime += lTrackStatusRecord.EndTime - aStint.StartTime
            ElseIf lTrackStatusRecord.StartTime < aStint.StartTime AndAlso lTrackStatusRecord.EndTime > aStint.EndTime Then
                totalRedTime += aStint.EndTime - aStint.StartTime
            End If
        Next

        Return totalRedTime
    End Function

    Private Function GetCorrectedEndOfStintForDrivingTime(stintEndTime As Double, aDrivingTimeOptions As DrivingTimeCalculationSettingsContainer, sessionLength As Double) As Double
        ' With DrivingTimeStopsAtSessionDuration the end is capped at sessionLength: with a length
        ' of 3600, an end of 3700 gives 3600 and an end of 3500 stays 3500. Otherwise the cap is
        ' the finish time, and only once UpdateStatus has recorded one.
        If aDrivingTimeOptions.DrivingTimeStopsAtSessionDuration Then
            If stintEndTime > sessionLength Then
                Return sessionLength
            Else
                Return stintEndTime
            End If
        Else
            If myFinishedElapsedTime.HasValue AndAlso stintEndTime > myFinishedElapsedTime.Value Then
                Return myFinishedElapsedTime.Value
            Else
                Return stintEndTime
            End If
        End If
    End Function

    ''' <summary>
    ''' clears -current session variables
    ''' </summary>
    Public Sub ClearSessionVariables()
        ' Positions, gaps, intervals and the fixed-position flag are not reset here.
        myCurrentStatus = eCarStatus.Undefined
        myFinishedElapsedTime = Nothing
        ResetSectorCrossingAfterStart()
        ResetBestLapTime()
        ClearRedTrackStatusRecords()
        ' Cached stint driving times would otherwise carry over into the next session.
        ClearDrivingTimeLookUp()
        myListOfInvalidLaps.Clear()
        myDidTechnicalPitStop = False
    End Sub

    ''' <summary>
    ''' clears the lookuptable for driving times
    ''' </summary>
    Public Sub ClearDrivingTimeLookUp()
        myStintsDrivingTimeLookUp.Clear()
    End Sub

    ''' <summary>
    ''' Returns the driving time for the given stint
    ''' </summary>
    ''' <param name="stintEndTime">The end time that is used to calculate the driving time (this is also the current time)</param>
    ''' <param name="aStint">The stint of which the driving time is calculated</param>
    ''' <remarks>The driving time can be adjusted for red times</remarks>
    Private Function GetStintDrivingTime(stintEndTime As Double, aStint As Stint, aDrivingTimeOptions As DrivingTimeCalculationSettingsContainer, sessionLength As Double, excludeRed As Boolean) As Double

        ' Get the time before red status was set
        Dim drivingTime As Double = GetCorrectedEndOfStintForDrivingTime(stintEndTime, aDrivingTimeOptions, sessionLength) - aStint.StartTime

        ' If it is not needed to correct for red time return the driving time
        If excludeRed Then

            ' Correct for the occurred red status time between the start of the stint and the calculated end time
            drivingTime -= GetRedTimeForStint(aStint)
        End If

        ' Add to or update lookup table
        myStintsDrivingTimeLookUp(aStint.StintID) = drivingTime

        ' The value returned is also stored under aStint.StintID, replacing whatever that stint
        ' held before.
        Return drivingTime
    End Function

    ''' <summary>
    ''' Updates the class position of the car. If it has changed based on the incoming parameter add a new DB message to insert the new class position into the database
    ''' </summary>
    ''' <param name="classPosition"></param>
    Public Sub UpdateClassPosition(classPosition As Integer, aSessionID As String)
        If myClassPosition <> classPosition Then
            myClassPosition = classPosition

            ' This also carries the current overall position, so a class change writes both
            ' positions.
            AddNewDBSessionResultMessage(New DB_SessionResultsMessage(aSessionID, myCarID, myOverallPosition, myClassPosition))

            myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.ClassPosition) = myClassPosition
        End If

    End Sub

    Private Sub AddNewDBSessionResultMessage(aMessage As DB_SessionResultsMessage)
        ' At most one DB_SessionResultsMessage is kept in the queue. Each one carries both the
        ' overall and the class position, so only the newest is needed. The loop walks backwards
        ' so that RemoveAt does not skip the item that slides into the freed index. The new
        ' message goes to the end, behind any other message types.
        For lIndex As Integer = myListOfDBInsertMessages.Count - 1 To 0 Step -1
            If TypeOf (myListOfDBInsertMessages(lIndex)) Is DB_SessionResultsMessage Then
                myListOfDBInsertMessages.RemoveAt(lIndex)
            End If
        Next

        myListOfDBInsertMessages.Add(aMessage)
    End Sub


    ''' <summary>
    ''' Updates the overall position of the car. 
    ''' </summary>
    ''' <param name="overallPosition"></param>
    Public Function UpdateOverallPosition(overallPosition As Integer, isStartFinish As Boolean, isCarJustUpdated As Boolean, aSessionID As String, hasFixedPosition As Boolean) As Boolean
        ' If the position was fixed (for timing systems that provide reliable position) then ignore UpdateOverallPosition calls that use incorrect positions based on sector times instead.
        If myHasFixedPosition Then
            ' Once a data receiver has fixed the position, every later call returns False here.
            ' ClearSessionVariables does not reset this flag. The call that first passes
            ' hasFixedPosition = True still updates the position below, because the flag is stored
            ' after this check.
            Return False
        Else
            ' Update the hasfixedposition variable in case the datareceiver should fix the position.
            myHasFixedPosition = hasFixedPosition
        End If
        If isStartFinish Then

            ' The gain is measured against the position at the previous start/finish crossing, not
            ' the previous update. If the last crossing was P5 and the car crosses in P3, the gain
            ' is 5 - 3 = 2. A drop from P3 to P5 gives -2.
            If (myOverallPosition <> overallPosition) Then

                ' This assures that the display in cardataitem keeps the correct number of lost positions.
                myNumberOfPositionsGainedLastLapOverall = myLastStartFinishPosition - overallPosition

                myOverallPosition = overallPosition

                AddNewDBSessionResultMessage(New DB_SessionResultsMessage(aSessionID, myCarID, myOverallPosition, myClassPosition))

                myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.Position) = myOverallPosition
                myLastStartFinishPosition = myOverallPosition
                ' True means something the caller displays has changed. The end of the function
                ' returns False when nothing changed.
                Return True
            Else
                ' The position already changed between crossings through a non-start/finish
                ' update, so it equals overallPosition but differs from the last crossing. If the
                ' last crossing was P5 and a sector update moved the car to P4, crossing in P4
                ' gives a gain of 1 and moves the baseline to 4.
                If myOverallPosition <> myLastStartFinishPosition Then
                    ' This assures that the display in cardataitem keeps the correct number of lost positions.
                    myNumberOfPositionsGainedLastLapOverall = myLastStartFinishPosition - overallPosition

                    myLastStartFinishPosition = myOverallPosition
                    Return True
                ElseIf myNumberOfPositionsGainedLastLapOverall <> 0 And isCarJustUpdated Then
                    myNumberOfPositionsGainedLastLapOverall = 0
                    Return True
                End If
            End If
        Else
            ' Updates off the start/finish line change the position, the database queue and the
            ' graph only. The gain and myLastStartFinishPosition stay as they were, so the next
            ' crossing still compares against the last crossing.
            If myOverallPosition <> overallPosition Then
                myOverallPosition = overallPosition

                AddNewDBSessionResultMessage(New DB_SessionResultsMessage(aSessionID, myCarID, myOverallPosition, myClassPosition))

                myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.Position) = myOverallPosition
                Return True
            End If
        End If

        Return False
    End Function

    Public Sub UpdateIntervalToCarBehindOverall(anInterval As Double, isStartFinish As Boolean)
        myIntervalToCarBehindOverall = anInterval

        ' The lap counts are for the lap in progress: after 10 completed laps, this is sent as lap
        ' 11. myCurrentStint must be set, or this throws.
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New IntervalUIUpdateMessage(myCarID, Guid.Empty, anInterval, IntervalUIUpdateMessage.eIntervalType.ToCarBehind, GapUIUpdateMessage.PositionType.Overall, myCurrentStint.StintIndex, myNumberOfLapsCompleted + 1, GetNumberOfLapsInCurrentStint() + 1, isStartFinish))
    End Sub

    Public Sub UpdateIntervalToCarBehindClass(anInterval As Double, isStartFinish As Boolean)
        myIntervalToCarBehindClass = anInterval

        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New IntervalUIUpdateMessage(myCarID, Guid.Empty, anInterval, IntervalUIUpdateMessage.eIntervalType.ToCarBehind, GapUIUpdateMessage.PositionType.Category, myCurrentStint.StintIndex, myNumberOfLapsCompleted + 1, GetNumberOfLapsInCurrentStint() + 1, isStartFinish))
    End Sub


    ''' <summary>
    ''' The gap and interval are set to the maximum value if the car cannot be compared or are on different laps.
    ''' </summary>
    ''' <param name="gap">To a car on the same lap</param>
    ''' <param name="numberOfLapsBehind">To a car that has completed a different number of laps</param>
    ''' <param name="anInterval"></param>
    Public Sub UpdateGapAndIntervalOverall(gap As Double, numberOfLapsBehind As Integer, anInterval As Double, gapUpdateType As eGapUpdateType)
        myGapToOverallLeader = gap
        myIntervalOverall = anInterval
        ' Negative laps-behind values are clamped, so -1 is reported and stored as 0.
        If numberOfLapsBehind < 0 Then
            numberOfLapsBehind = 0
        End If
        myNumberOfLapsBehind = numberOfLapsBehind

        ' The gap, not anInterval, is stored under IntervalOverall.
        myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.GapToLeader) = gap

        Dim lNumberOfLapsCompleted As Integer = myNumberOfLapsCompleted
        Dim lNumberOfLapsInCurrentStint As Integer = GetNumberOfLapsInCurrentStint()

        ' This is the same pre-increment as in UpdateGapAndIntervalCategory, applied only to
        ' sector-time updates.
        If gapUpdateType = eGapUpdateType.AtSectorCrossing Then
            lNumberOfLapsCompleted += 1
            lNumberOfLapsInCurrentStint += 1
        End If
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New GapUIUpdateMessage(myCarID, Guid.Empty, gap, anInterval, GapUIUpdateMessage.PositionType.Overall, numberOfLapsBehind, myCurrentStint.StintIndex, lNumberOfLapsCompleted, lNumberOfLapsInCurrentStint, CurrentLapID, myCurrentStint.StintID, gapUpdateType))
    End Sub

    ''' <summary>
    ''' The gap and interval are set to the maximum value if the car cannot be compared or are on different laps.
    ''' </summary>
    ''' <param name="gap">To a car on the same lap</param>
    ''' <param name="numberOfLapsBehind">To a car that has completed a different number of laps</param>
    Public Sub UpdateGapAndIntervalCategory(gap As Double, numberOfLapsBehind As Integer, interval As Double, gapUpdateType As eGapUpdateType)
        myGapToClassLeader = gap
        myIntervalClass = interval
        If numberOfLapsBehind < 0 Then
            numberOfLapsBehind = 0
        End If
        myNumberOfLapsBehindClass = numberOfLapsBehind

        Dim lNumberOfLapsCompleted As Integer = myNumberOfLapsCompleted
        Dim lNumberOfLapsInCurrentStint As Integer = GetNumberOfLapsInCurrentStint

        If gapUpdateType = eGapUpdateType.AtSectorCrossing Then
            ' sector gap times comes so fast that the display will still show the time of the previous sector when displaying the gap. So the number of laps completed and the number of laps in the current stint needs to be preincremented for the overall gap update and interval update, otherwise the intervals will flicker. This takes care of this
            lNumberOfLapsCompleted += 1
            lNumberOfLapsInCurrentStint += 1
        End If
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New GapUIUpdateMessage(myCarID, Guid.Empty, gap, interval, GapUIUpdateMessage.PositionType.Category, numberOfLapsBehind, myCurrentStint.StintIndex, lNumberOfLapsCompleted, lNumberOfLapsInCurrentStint, CurrentLapID, myCurrentStint.StintID, gapUpdateType))

        ' Unlike the gap message, this interval message always uses the ongoing lap (+1). Its last
        ' argument is True only for lap-time updates. The overall method queues no interval
        ' message of its own.
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New IntervalUIUpdateMessage(myCarID, Guid.Empty, interval, IntervalUIUpdateMessage.eIntervalType.ToCarAhead, GapUIUpdateMessage.PositionType.Category, myCurrentStint.StintIndex, myNumberOfLapsCompleted + 1, GetNumberOfLapsInCurrentStint() + 1, gapUpdateType = eGapUpdateType.AtStartFinish))

        ' As in the overall version, the gap is stored under IntervalClass.
        myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.GapToClassLeader) = gap

    End Sub

    ''' <summary>
    ''' Returns the gap UI update messages (interval messages are added in the GUI itl gets the interval from the gap messages properties)
    ''' </summary>
    ''' <returns>The GAP UI Update messages</returns>
    Public Function GetGapMessages(aControlID As Guid) As List(Of BaseUIUpdateMessage)
        Dim lReturnList As List(Of BaseUIUpdateMessage) = New List(Of BaseUIUpdateMessage)

        ' These are rebuilt from the stored state for a single control, with lap counts that are
        ' not incremented and the LapTime update type. This lets a view be refilled on entry.
        lReturnList.Add(New GapUIUpdateMessage(myCarID, aControlID, myGapToOverallLeader, myIntervalOverall, GapUIUpdateMessage.PositionType.Overall, myNumberOfLapsBehind, myCurrentStint.StintIndex, myNumberOfLapsCompleted, GetNumberOfLapsInCurrentStint(), CurrentLapID, myCurrentStint.StintID, eGapUpdateType.AtStartFinish))
        lReturnList.Add(New GapUIUpdateMessage(myCarID, aControlID, myGapToClassLeader, myIntervalClass, GapUIUpdateMessage.PositionType.Category, myNumberOfLapsBehindClass, myCurrentStint.StintIndex, myNumberOfLapsCompleted, GetNumberOfLapsInCurrentStint(), CurrentLapID, myCurrentStint.StintID, eGapUpdateType.AtStartFinish))

        Return lReturnList
    End Function

    Public Sub AddSectorUIUpdateMessageToList(aMessage As SectorUIUpdateMessage)
        ' Remove surplus generated messages from before the session has really started
        If myListOfSectorUIUpdateMessages.Count > 0 Then
            ' The oldest messages are trimmed until the count is at most the number of sectors,
            ' and one is then added. With 3 sectors and 5 stored messages, the list is trimmed to
            ' 3 and holds 4 after the Add.
            While myListOfSectorUIUpdateMessages.Count > mySectorInfoList.Count
                myListOfSectorUIUpdateMessages.RemoveAt(0)
            End While
        End If

        myListOfSectorUIUpdateMessages.Add(CType(aMessage.Clone, SectorUIUpdateMessage))
    End Sub

    Public Sub AddSpeedTrapUIUpdateMessageToList(aMessage As SpeedTrapUIUpdateMessage)
        Dim lNumberOfTopSpeedSectors As Integer = SectorTimeInfo.GetNumberOfTopSpeedSectors(mySectorInfoList)
        ' Remove surplus generated messages from before the session has really started
        If myListOfSpeedTrapUIUpdateMessages.Count > 0 Then
            ' The limit is the top-speed sectors plus the speed traps. With 1 top-speed sector and
            ' 2 traps, at most 3 messages remain before the new one is added.
            While myListOfSpeedTrapUIUpdateMessages.Count > lNumberOfTopSpeedSectors + mySpeedTrapList.Count
                myListOfSpeedTrapUIUpdateMessages.RemoveAt(0)
            End While
        End If

        myListOfSpeedTrapUIUpdateMessages.Add(CType(aMessage.Clone, SpeedTrapUIUpdateMessage))
    End Sub

    Public Function GetSectorCrossingElapsedTime(aSectorIndex As Integer, aLapNumber As Integer) As Double
        ' -1 is returned when no list exists or the index is past the end. A negative aSectorIndex
        ' is not guarded and makes the list indexer throw.
        If mySectorInfoList Is Nothing Then
            Return -1
        End If
        If aSectorIndex < mySectorInfoList.Count Then
            Return mySectorInfoList(aSectorIndex).GetCrossingElapsedTime(aLapNumber)
        Else
            Return -1
        End If
    End Function

    Public Function GetAverageSectorTimeForCalculations(aSectorIndex As Integer, aTrackStatus As eTrackStatus, aTrackMapDefinitionContainer As TrackMapDefinitionContainer) As Double
        If mySectorInfoList Is Nothing Then
            ' Double.MaxValue is returned when no value is known. Callers must treat it as "no
            ' average", not as a time.
            Return Double.MaxValue
        End If

        If (aTrackStatus = eTrackStatus.FlagSlow OrElse aTrackStatus = eTrackStatus.FlagVSC) Then
            If aTrackMapDefinitionContainer IsNot Nothing AndAlso aSectorIndex < aTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP.Count Then
                ' Under a slow or VSC flag the time comes from the track map sector length and a
                ' fixed divisor, ignoring the car's own averages. For example, a length of 1000
                ' gives about 45.0. Without a map or a matching sector, it falls through to the
                ' checks below.
                Return aTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP(aSectorIndex).Length / 22.2222
            End If
        End If

        ' Under a yellow flag the map-based value is used here only for sectors beyond the car's
        ' own sector list. A length of 1000 gives about 36.0.
        If (aTrackStatus = eTrackStatus.FlagYellow AndAlso aTrackMapDefinitionContainer IsNot Nothing AndAlso aSectorIndex < aTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP.Count AndAlso aSectorIndex >= mySectorInfoList.Count) Then
            Return aTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP(aSectorIndex).Length / 27.7777
        End If

        If aSectorIndex < mySectorInfoList.Count Then
            Dim lReturnValue = mySectorInfoList(aSectorIndex).GetAverage(aTrackStatus)
            ' Under a yellow flag, a sector in the car's list that has no usable average (0 or
            ' less, or Double.MaxValue) also falls back to the map-based value.
            If ((lReturnValue <= 0 OrElse (lReturnValue = Double.MaxValue)) AndAlso aTrackStatus = eTrackStatus.FlagYellow) AndAlso aTrackMapDefinitionContainer IsNot Nothing AndAlso aSectorIndex < aTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP.Count Then
                Return aTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP(aSectorIndex).Length / 27.7777
            End If
            Return lReturnValue
        Else
            Return Double.MaxValue
        End If
    End Function

    Public Function GetSectorLastCrossingElapsedTime(aSectorIndex As Integer) As Double
        If mySectorInfoList Is Nothing Then
            Return -1
        End If
        If aSectorIndex < mySectorInfoList.Count Then
            Return mySectorInfoList(aSectorIndex).GetLastCrossingElapsedTime()
        Else
            Return -1
        End If
    End Function

    Public Sub HandleSectorLineCrossing(aTimeOfDayOfSectorCrossing As Double, aSessionTimeOfSectorCrossing As Double)

        myLastTimeOfDayOfSectorStripCrossing = aTimeOfDayOfSectorCrossing
        myLastSessionTimeOfSectorStripCrossing = aSessionTimeOfSectorCrossing

        ' A driver chosen in the pits is applied at the first sector crossing afterwards.
        SetDriverAfterPitOut()

    End Sub

    Private Sub SetDriverAfterPitOut()
        ' reset driver here if necesary, and keep current driverindex
        If myDriverWasSetInPits Then
            myCurrentDriverIndex = myDriverIndexInPits
            myDriverIndexInPits = -1
            myDriverIndexInPits = 0

            If myCurrentDriverIndex >= 0 And myCurrentDriverIndex < myListOfDrivers.Count Then
                ' The flag is cleared only when the stored index is inside the driver list.
                ' Otherwise the next sector crossing runs this again.
                UpdateDriverNameOnDGVRows(myListOfDrivers(myCurrentDriverIndex).LastName, myListOfDrivers(myCurrentDriverIndex).IsCoDriver)
                myDriverWasSetInPits = False
            End If
        End If
    End Sub

    Private Sub ResetSectorVariables()

        ' Only the current index and the latched values are reset. myPreviousSectorIndex keeps its
        ' value.
        myCurrentSectorIndex = 0

        For Each lItem As SectorTimeInfo In mySectorInfoList

            lItem.ResetLatchedValues()

        Next

    End Sub

    Public Sub HandleBlankSectorLineCrossing(nextSectorIndex As Integer, previousSectorIndex As Integer)

        ' The start/finish flag is kept only when the previous sector is the last one or beyond
        ' it. With 4 sectors, previous indexes 0 to 2 clear it and 3 keeps it.
        If previousSectorIndex <= mySectorInfoList.Count - 2 Then
            myIsStartFinishReceived = False
        End If

        myPreviousSectorIndex = previousSectorIndex
        myCurrentSectorIndex = nextSectorIndex

    End Sub

End Class
