' Keeps one car's derived figures and event state in step with incoming timing messages. The
' calculation entry points refresh lap averages, best-X values for sectors, non-track sectors and
' speed traps, stints, activated drivers, driving time and driver rest times, and they re-emit
' stint figures to the UI. Handlers for kilowatt, attack mode, joker and track limits messages
' update per-car fields, and most of them enqueue a UI message to both queues with Guid.Empty as
' the target. Track limit warnings go through a reset, delete or add path. That path keeps the car
' and driver counters and the duplicate-detection collections consistent, and it writes to the
' database only when not in recovery mode.
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Partial Public Class CarDataItem

#Region "Driving Time Calculation"
    ''' <summary>
    ''' Full refresh: averages and best-X values are recomputed first, using the completed lap count
    ''' where a manager needs it, then stints and drivers, and then driving time and rest times
    ''' last.
    ''' </summary>
    Public Sub UpdateCalculations(drivingTimeOptions As DrivingTimeCalculationSettingsContainer,
                                  sessionLength As Double)
        myXBestLapsAverageManager.RefreshCalculation()
        myXPercentBestLapsAverageManager.RefreshCalculation(myNumberOfLapsCompleted)
        myMovingLaptimeAverageManager.RefreshCalculation()
        For Each drvDataItem In mySectorInfoList
            drvDataItem.RefreshBestXCalculations(myNumberOfLapsCompleted)
        Next
        For Each drvDataItem In myNonTrackSectorInfoList
            drvDataItem.RefreshBestXCalculations(myNumberOfLapsCompleted)
        Next
        For Each drvDataItem In mySpeedTrapList
            drvDataItem.RefreshBestXCalculations(myNumberOfLapsCompleted)
        Next
        For Each stintItem In myListOfCompletedStints
            stintItem.UpdateCalculations()
        Next
        If (myCurrentStint IsNot Nothing) Then
            myCurrentStint.UpdateCalculations()
        End If
        'Do driving time calculations on all driver items.
        For Each driverItem As DriverDataItem In myListOfDrivers
            ' Only activated drivers are recalculated; deactivated drivers keep whatever values
            ' they last had.
            If driverItem.IsActivated Then driverItem.UpdateCalculations()
        Next
        RefreshAllDriveTimeCalculations(myCurrentElapsedTime, drivingTimeOptions, sessionLength)
        UpdateRestTimes()
    End Sub

    ''' <summary>
    ''' Lighter path that skips the lap, sector and speed trap refreshes. It recomputes driving time
    ''' and resends a StintDataUpdate message for every completed stint plus the live stint.
    ''' </summary>
    Public Sub UpdateDrivingTimeCalculationsOnly(drivingTimeOptions As DrivingTimeCalculationSettingsContainer,
                                                 sessionLength As Double)
        RefreshAllDriveTimeCalculations(myCurrentElapsedTime, drivingTimeOptions, sessionLength)
        'emit stint driving time update.
        For Each stintItem In myListOfCompletedStints
            ResendStintDrivingTimeCalculation(stintItem, drivingTimeOptions, sessionLength)
        Next
        ' The current stint can already sit in the completed list, and this Contains check keeps
        ' it from being sent twice.
        If myCurrentStint IsNot Nothing AndAlso Not myListOfCompletedStints.Contains(myCurrentStint) Then
            ResendStintDrivingTimeCalculation(myCurrentStint, drivingTimeOptions, sessionLength)
        End If
    End Sub
    ''' <summary>
    ''' Builds a full stint UI message from the stint's stored results. Driving time and the second
    ''' time value come from the same GetStintDrivingTime call, up to the stint's EndTime, differing
    ''' only in the final flag (True versus False).
    ''' </summary>
    Private Sub ResendStintDrivingTimeCalculation(s As Stint,
                                                  drivingTimeOptions As DrivingTimeCalculationSettingsContainer,
                                                  sessionLength As Double)
        Dim drivingTime = GetStintDrivingTime(s.EndTime, s, drivingTimeOptions, sessionLength, True)
        Dim mobilTime = GetStintDrivingTime(s.EndTime, s, drivingTimeOptions, sessionLength, False)
        ' Double.MaxValue stays in place as the value sent whenever the corresponding full or
        ' sanitized stint result is missing.
        Dim avgLapInStint As Double = Double.MaxValue
        Dim sanitizedAvgLapInStint As Double = Double.MaxValue
        Dim degredation As Double = Double.MaxValue
        If s.FullStintResult IsNot Nothing Then
            avgLapInStint = s.FullStintResult.AverageLaptime
        End If
        If s.SanitizedStintResult IsNot Nothing Then
            sanitizedAvgLapInStint = s.SanitizedStintResult.AverageLaptime
            degredation = s.SanitizedStintResult.Degredation
        End If
        Dim energyConsumed As Double? = s.EnergyConsumedInStint
        ' For the live stint (same StintID as the current stint and not yet completed), energy is
        ' read from GetCurrentStintEnergyConsumed instead of the value stored on the stint.
        If myCurrentStint IsNot Nothing AndAlso s.StintID = myCurrentStint.StintID AndAlso Not myListOfCompletedStints.Contains(
            s) Then
            energyConsumed = GetCurrentStintEnergyConsumed()
        End If
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New StintUIUpdateMessage(myCarID, Guid.Empty, s.StintID,
                                                                                     s.StintIndex, s.StartingLap,
                                                                                     s.TotalNumberOfLaps, s.NumberOfGreenLaps,
                                                                                     avgLapInStint,
                                                                                     sanitizedAvgLapInStint, degredation,
                                                                                     s.DriverID,
                                                                                     StintUIUpdateMessage.
                                                                                         StintMessageTypeEnum.StintDataUpdate,
                                                                                     s.StartTime,
                                                                                     s.LastLap, s.EndTime, drivingTime,
                                                                                     mobilTime, s.TheoreticalBestLap, s.BestLap,
                                                                                     energyConsumed,
                                                                                     s.EnergyAtStintStart,
                                                                                     s.EnergyAveragePerLap,
                                                                                     s.EnergyAveragePerGreenLap,
                                                                                     s.EnergyAveragePerYellowLap))
    End Sub
    ''' <summary>
    ''' The current driver's rest is reset to 0. Any other driver with completed stints gets elapsed
    ''' time minus the latest end of those stints: with elapsed 5000 and stints ending at 1200 and
    ''' 3100, rest is 1900. Drivers with neither are left untouched.
    ''' </summary>
    Private Sub UpdateRestTimes()
        Dim currDriverID = GetCurrentDriverID()
        For Each driver In myListOfDrivers
            If driver.DriverID = currDriverID Then
                driver.RefreshRestTime(0)
            ElseIf myListOfCompletedStints.Any(
                Function(s) s.DriverID = driver.DriverID) Then
                Dim lastStintEnd As Double = myListOfCompletedStints.Where(
                    Function(s) s.DriverID = driver.DriverID).Select(
                    Function(s) s.EndTime).Max
                driver.RefreshRestTime(myCurrentElapsedTime - lastStintEnd)
            End If
        Next
    End Sub

    Public Property CarSimulationState As SimulationState

    Public Property EnergyRemainingEndOfLap As Double
    ''' <summary>
    ''' CarSimulationState must be assigned before this is called, since it is dereferenced directly
    ''' together with the car's overall interval.
    ''' </summary>
    Public Sub UpdateEndOfLap_Sim(aLapTimeOfCarInFront As Double)
        CarSimulationState.UpdateEndOfLap(aLapTimeOfCarInFront, myIntervalOverall)
    End Sub
#End Region

#Region "UI Update Implementation"

#Region "Kilowatts"
    Public Sub HandleKilowattMessage(message As GalveZa.Core.Definitions.Communication.Messages.KilowattMessage)
        ' The lap power mode only ever rises: a lower PowerMode leaves the latched value
        ' unchanged.
        If message.PowerMode > myLatchedLapPowerMode Then
            myLatchedLapPowerMode = message.PowerMode
        End If
        ' The message reaches the current sector only when the index is within the sector list;
        ' otherwise only the latch above is updated.
        If (myCurrentSectorIndex < mySectorInfoList.Count) Then
            mySectorInfoList(myCurrentSectorIndex).HandleKilowattMessage(message)
        End If
    End Sub
#End Region

#Region "Attack Mode"

    ''' <summary>
    ''' An activation is counted once, so repeated active messages neither restart the timer nor
    ''' raise the count. An inactive message without a recorded start adds nothing. Start at 100 and
    ''' end at 340 adds 240 to the finished total.
    ''' </summary>
    Public Sub HandleAttackModeMessage(aMessage As GalveZa.Core.Definitions.Communication.Messages.AttackModeMessage,
                                       sessionTime As Double)
        If (aMessage.IsActive) Then
            If Not (myStartSessionTimeOfAttackMode.HasValue) Then
                myStartSessionTimeOfAttackMode = sessionTime
                myNumberOfAttackModesStarted += 1
            End If
        Else
            If myStartSessionTimeOfAttackMode.HasValue Then
                myTotalTimeInFinishedAttackModes += sessionTime - myStartSessionTimeOfAttackMode.Value
                myStartSessionTimeOfAttackMode = Nothing
            End If
        End If
        ' Sent on every call, duplicates included, so the UI always reflects the current count,
        ' finished total and open start.
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(GetAttackModeUIMessage(Guid.Empty))
    End Sub


    ''' <summary>
    ''' The open start time is passed as a nullable value and is Nothing whenever no attack mode is
    ''' running.
    ''' </summary>
    Public Function GetAttackModeUIMessage(targetControl As Guid) As AttackModeUIUpdateMessage
        Return New AttackModeUIUpdateMessage(myCarID, targetControl, myNumberOfAttackModesStarted,
                                             myTotalTimeInFinishedAttackModes, myStartSessionTimeOfAttackMode)
    End Function

#End Region

#Region "Joker"
    Public Sub HandleJokerMessage(aMessage As GalveZa.Core.Definitions.Communication.Messages.JokerMessage)
        ' The lap number is set through the JokerLapNumber property, while the message below reads
        ' the myJokerLapNumber field.
        myDidJokerLap = True
        JokerLapNumber = aMessage.LapNumber
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(GetJokerMessage(Guid.Empty))
    End Sub

    Public Function GetJokerMessage(targetControl As Guid) As JokerUIUpdateMessage
        Return New JokerUIUpdateMessage(myCarID, targetControl, myDidJokerLap, myJokerLapNumber)
    End Function
#End Region

#Region "Technical Pit Stop"
    ''' <summary>
    ''' Only reads the flag; nothing in this part of the class sets it.
    ''' </summary>
    Public Function GetTechnicalPitStopMessage(targetControl As Guid) As TechnicalPitStopsUIUpdateMessage
        Return New TechnicalPitStopsUIUpdateMessage(myCarID, targetControl, myDidTechnicalPitStop)
    End Function
#End Region

#Region "Sector Information"
    ''' <summary>
    ''' An index at or beyond the sector count yields a default BestLapExtraInfo instead of
    ''' throwing.
    ''' </summary>
    Public Function GetBestLapExtraInfoForSector(sectorIndex As Integer) As BestLapExtraInfo
        If (sectorIndex < mySectorInfoList.Count) Then
            Return mySectorInfoList(sectorIndex).GetBestLapExtraInfo()
        Else
            Return New BestLapExtraInfo()
        End If

    End Function

    ''' <summary>
    ''' Bounds-checked against mySectorInfoList, with the same default result when out of range.
    ''' </summary>
    Public Function GetBestLapExtraInfoForNonTrackSector(sectorIndex As Integer) As BestLapExtraInfo
        If (sectorIndex < mySectorInfoList.Count) Then
            Return mySectorInfoList(sectorIndex).GetBestLapExtraInfoNTS()
        Else
            Return New BestLapExtraInfo()
        End If

    End Function
#End Region

    Public Overrides Function ToString() As String
        Return myCarNumber
    End Function

#Region "Team Name Detection"
    Public Sub UpdateOriginalTeamName(aTeamName As String)
        myOriginalTeamName = aTeamName
    End Sub

    Public Sub UpdateOriginalCarMake(aCarMake As String)
        myOriginalCarMake = aCarMake
    End Sub
#End Region

#End Region

#Region "Stint Manager"
    ''' <summary>
    ''' A stint number or starting lap below 1 or equal to Int32.MaxValue counts as "not supplied"
    ''' and is ignored. Returns Nothing when there is no current stint or when neither value was
    ''' applied.
    ''' </summary>
    Public Function UpdateStintNumberForCar(aStintNumber As Integer, aSessionID As Guid,
                                            aStartingLapNumber As Integer) As DB_StintMessage
        If myCurrentStint Is Nothing Then
            Return Nothing
        End If
        Dim changed As Boolean = False
        If aStintNumber >= 1 AndAlso aStintNumber <> Int32.MaxValue Then
            ' Stint numbers arrive 1-based and the index is 0-based, so stint 3 becomes index 2.
            myCurrentStint.SetStintIndex(aStintNumber - 1)
            ' UI Update will occur on next lap, when the grid is refreshed.
            changed = True
        End If
        If aStartingLapNumber >= 1 AndAlso aStartingLapNumber <> Int32.MaxValue Then
            myCurrentStint.UpdateStintStartLapNumber(aStartingLapNumber)
            changed = True
        End If

        If changed Then
            ' The returned message carries the current stint's lap counts, the current driver and
            ' three entries of myBasicGraphCurrentData, so the caller can persist the changed
            ' stint.
            Return New DB_StintMessage(myCurrentStint.StintID, myCurrentStint.StartingLap,
                                       GetNumberOfLapsInCurrentStint(), GetNumberOfGreenLapsInCurrentStint(),
                                       myBasicGraphCurrentData(13), myBasicGraphCurrentData(12),
                                       myBasicGraphCurrentData(11),
                                       GetCurrentDriverID(), aSessionID, myCurrentStint.StintIndex, myCarID,
                                       myCurrentStint.StartTime, myCurrentStint.EndTime)
        Else
            Return Nothing
        End If

    End Function
#End Region

#Region "Track Limit Warnings"

    ''' <summary>
    ''' Sums every warning type's count: {A: 2, B: 1} gives 3. Types removed at zero contribute
    ''' nothing.
    ''' </summary>
    Public ReadOnly Property TrackLimitsCount As Integer
        Get
            Dim count As Integer = 0
            For Each item In myTrackLimitsCounter
                count += item.Value
            Next
            Return count
        End Get
    End Property

    ''' <summary>
    ''' Returns the array produced by HandleDeletedLapMessage only when EmitDeletedLap is set on an
    ''' accepted add or delete; every other path returns Nothing.
    ''' </summary>
    Public Function HandleTrackLimitsWarningMessage(aMessage As Definitions.Communication.Implementation.Messages.TrackLimitsWarningMessage,
                                                    recoveryMode As Boolean, aSessionID As String) As Double()
        If (aMessage.Reset) Then
            'Clear all track limits warnings
            For Each drivers In myListOfDrivers
                ' Each driver/warning-type pair gets a zero-count message before the dictionary is
                ' cleared, so the UI can blank every entry it shows.
                For Each drv In drivers.TrackLimitsCounter
                    myUIUpdateMessageManager.EnqueueMessageToBothQueues(
                        New DriverTrackLimitsWarningUIUpdateMessage(myCarID, drivers.DriverID, Guid.Empty, Nothing, 0,
                                                                    "", drv.Key, ""))
                Next
                'Clear driver track limits info
                drivers.TrackLimitsCounter.Clear()
            Next
            'Clear car track limits info
            myTrackLimitsCounter.Clear()
            ' The duplicate-detection collections are cleared too, so warnings at previously seen
            ' times or indices are accepted again after a reset.
            myTrackLimitsSessionTime.Clear()
            myTrackLimitsIndices.Clear()
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New TrackLimitsWarningUIUpdateMessage(myCarID, True, Guid.Empty))
        Else
            ' Session times within 0.5 of each other are treated as the same warning: a stored
            ' 120.0 matches an incoming 120.4.
            Dim epsilon As Double = 0.5
            If (aMessage.Delete) Then
                'Find wich time to delete
                Dim timeToDelete As Double = aMessage.SessionTime.Value
                ' When the message carries an index, deletion relies on the index collection alone
                ' and the session-time list is left alone. A failed Remove means the index was
                ' never recorded, and the message is ignored with no counter change.
                If (aMessage.Index >= 0) Then
                    'Using index
                    If (myTrackLimitsIndices.Remove(aMessage.Index) = False) Then
                        Return Nothing
                    End If
                Else
                    'Using session time

                    Dim foundIndex As Integer = -1
                    For i As Integer = 0 To myTrackLimitsSessionTime.Count - 1
                        Dim curValue As Double = myTrackLimitsSessionTime(i)

                        ' The first stored time within epsilon wins.
                        If (Math.Abs(curValue - aMessage.SessionTime.Value) <= epsilon) Then foundIndex = i : Exit For
                    Next

                    If (foundIndex < 0) Then
                        Return Nothing
                    End If

                    ' The stored time replaces the incoming one, so the database delete, which
                    ' compares SessionTime exactly, targets the recorded row: incoming 120.4
                    ' deletes 120.0.
                    timeToDelete = myTrackLimitsSessionTime(foundIndex)
                    myTrackLimitsSessionTime.RemoveAt(foundIndex)
                End If
                'Update car track limits info
                If (myTrackLimitsCounter.ContainsKey(aMessage.WarningType)) Then
                    ' A type's counter is removed once it reaches zero, so TrackLimitsCount and
                    ' the refresh messages no longer list it.
                    myTrackLimitsCounter(aMessage.WarningType) -= 1
                    If (myTrackLimitsCounter(aMessage.WarningType) <= 0) Then
                        myTrackLimitsCounter.Remove(aMessage.WarningType)
                    End If
                End If
                ' The lap is derived from the deleted warning's time so the decrement is charged
                ' to whoever drove that lap.
                Dim lap As Integer = GetLapNumber(timeToDelete)
                'Update driver track limits info
                Dim drv As DriverDataItem = GetDriverInCarAtLap(lap)
                If (drv IsNot Nothing) Then
                    If (drv.TrackLimitsCounter.ContainsKey(aMessage.WarningType)) Then
                        drv.TrackLimitsCounter(aMessage.WarningType) -= 1
                        If (drv.TrackLimitsCounter(aMessage.WarningType) <= 0) Then
                            drv.TrackLimitsCounter.Remove(aMessage.WarningType)
                        End If
                        ' After a removal the driver's count reads 0 instead of failing the
                        ' dictionary lookup.
                        Dim drvCount As Integer = If(drv.TrackLimitsCounter.ContainsKey(aMessage.WarningType),
                                                drv.TrackLimitsCounter(aMessage.WarningType), 0)
                        myUIUpdateMessageManager.EnqueueMessageToBothQueues(
                            New DriverTrackLimitsWarningUIUpdateMessage(myCarID, drv.DriverID, Guid.Empty, timeToDelete,
                                                                        drvCount, aMessage.Location, aMessage.WarningType,
                                                                        aMessage.Comment))
                    End If
                End If

                Dim carCount As Integer = If(myTrackLimitsCounter.ContainsKey(aMessage.WarningType), myTrackLimitsCounter(aMessage.WarningType), 0)
                Dim driverLName As String = If(drv IsNot Nothing, drv.LastName, "")

                ' Delete = True tells the UI to drop this warning; the count is the car's
                ' remaining total for the type.
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(
                    New TrackLimitsWarningUIUpdateMessage(myCarID, lap, Guid.Empty, timeToDelete, aMessage.DayTime,
                                                          carCount, aMessage.Location, aMessage.WarningType,
                                                          aMessage.Comment, False, driverLName) With {.Delete = True})

                ' In recovery mode only in-memory state and UI messages change; no database work
                ' is queued.
                If (recoveryMode = False) Then
                    myDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("TLWsTable",
                        "SessionID = @SessionID AND CarID = @CarID AND SessionTime = @SessionTime AND WarningType = @WarningType",
                        New GenericParameter("@SessionID", aSessionID), New GenericParameter("@CarID", myCarID),
                        New GenericParameter("@SessionTime", timeToDelete),
                        New GenericParameter("@WarningType", aMessage.WarningType)))
                End If

                ' Deleting the warning also cancels the matching deleted lap, keyed by the same
                ' time through IsCancelled.
                If aMessage.EmitDeletedLap Then
                    Return HandleDeletedLapMessage(New DeletedLapMessage(myCarID, -1, Date.MinValue, timeToDelete) With {
                    .IsCancelled = True
                    }, aSessionID)
                End If
            Else
                ' An index the collection already holds makes Add return False, and the message is
                ' ignored as a duplicate.
                If (aMessage.Index >= 0) Then
                    'Using index
                    If (myTrackLimitsIndices.Add(aMessage.Index) = False) Then
                        Return Nothing
                    End If
                Else
                    'Using session time
                    Dim inThreshold = myTrackLimitsSessionTime.Any(
                        Function(d) Math.Abs(d - aMessage.SessionTime.Value) <= epsilon)
                    ' A duplicate within epsilon is dropped entirely, with no counter, UI or
                    ' database change.
                    If inThreshold Then
                        Return Nothing
                    Else
                        myTrackLimitsSessionTime.Add(aMessage.SessionTime.Value)
                    End If
                End If
                'Update car track limits info
                If (myTrackLimitsCounter.ContainsKey(aMessage.WarningType)) Then
                    myTrackLimitsCounter(aMessage.WarningType) += 1
                Else
                    myTrackLimitsCounter.Add(aMessage.WarningType, 1)
                End If
                ' A missing session time gives lap 0, which then matters to the driver lookup
                ' below.
                Dim lap As Integer = GetLapNumber(aMessage.SessionTime)
                'Update driver track limits info
                Dim drv As DriverDataItem = GetDriverInCarAtLap(lap)
                If (drv IsNot Nothing) Then
                    If (drv.TrackLimitsCounter.ContainsKey(aMessage.WarningType)) Then
                        drv.TrackLimitsCounter(aMessage.WarningType) += 1
                    Else
                        drv.TrackLimitsCounter.Add(aMessage.WarningType, 1)
                    End If
                    myUIUpdateMessageManager.EnqueueMessageToBothQueues(
                        New DriverTrackLimitsWarningUIUpdateMessage(myCarID, drv.DriverID, Guid.Empty,
                                                                    aMessage.SessionTime, drv.TrackLimitsCounter(aMessage.WarningType),
                                                                    aMessage.Location, aMessage.WarningType, aMessage.Comment))
                End If

                If (recoveryMode = False) Then
                    ' DayTime.Value is read here as well as SessionTime.Value, unlike the UI
                    ' message, which passes the nullable values through.
                    myDatabaseSharedMem.AddInsertMessageToQueue(New DB_TLWMessage(aSessionID, myCarID, lap, aMessage.SessionTime.Value, aMessage.DayTime.Value, aMessage.WarningType, aMessage.Location))
                End If
                Dim driverLName As String = If(drv IsNot Nothing, drv.LastName, "")
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(
                    New TrackLimitsWarningUIUpdateMessage(myCarID, lap, Guid.Empty, aMessage.SessionTime, aMessage.DayTime,
                                                          myTrackLimitsCounter(aMessage.WarningType), aMessage.Location,
                                                          aMessage.WarningType, aMessage.Comment, False, driverLName))

                If aMessage.EmitDeletedLap Then
                    ' An accepted warning can also produce a deleted-lap record at the same
                    ' session time.
                    Return HandleDeletedLapMessage(New DeletedLapMessage(myCarID, -1, Date.MinValue, aMessage.SessionTime.Value), aSessionID)
                End If
            End If
        End If
        Return Nothing
    End Function

    Public Function GetDriverNameAtLap(lapNumber As Integer) As String
        Dim drv As DriverDataItem = GetDriverInCarAtLap(lapNumber)
        If (drv Is Nothing) Then Return ""
        Return drv.LastName
    End Function

    ''' <summary>
    ''' The current stint is tried first when it started at or before the lap. If it starts exactly
    ''' on that lap and its driver ID is blank or equals the literal marker compared below, the
    ''' current driver is used instead. Otherwise completed stints are scanned from the end of the
    ''' list, and the first one starting at or before the lap decides. With stints starting at laps
    ''' 1, 30 and a current one at 60, lap 45 resolves to the lap-30 stint.
    ''' </summary>
    Private Function GetDriverInCarAtLap(lapNumber As Integer) As DriverDataItem
        If myCurrentStint IsNot Nothing AndAlso myCurrentStint.StartingLap <= lapNumber Then
            If myCurrentStint.StartingLap = lapNumber AndAlso (
                    String.IsNullOrWhiteSpace(myCurrentStint.DriverID) OrElse myCurrentStint.DriverID = "%^&*&^%") Then
                'current stint not synced!!!
                Return GetCurrentDriver()
            Else
                Dim drv = GetDriverByID(myCurrentStint.DriverID)
                ' If the stint's driver ID matches no known driver, the search falls through to
                ' the completed stints instead of returning Nothing.
                If (drv IsNot Nothing) Then Return drv
            End If
        End If
        'current stint not good.. 
        'check in reverse for completed stints
        For il As Integer = myListOfCompletedStints.Count - 1 To 0 Step -1
            Dim l = myListOfCompletedStints(il)
            If l.StartingLap <= lapNumber Then
                Dim drv = GetDriverByID(l.DriverID)
                If (drv IsNot Nothing) Then Return drv
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a session time to a lap number using the recorded start/finish crossing times, scanning
    ''' from the latest crossing backwards. With crossings [100, 200, 300], time 250 gives 3,
    ''' because 249 is above 200 but not 300.
    ''' </summary>
    Private Function GetLapNumber(sessionTime As Double?) As Integer
        If Not sessionTime.HasValue Then Return 0
        If myListOfStartFinishElapsedTimes.Count = 0 Then
            Return 1
        End If
        For idx As Integer = myListOfStartFinishElapsedTimes.Count To 1 Step -1
            ' One second is subtracted first, so a warning within a second after a crossing counts
            ' toward the earlier lap: time 300.5 still gives lap 3, not 4.
            Dim value As Double? = sessionTime - 1
            Dim currentTimeValue As Double = myListOfStartFinishElapsedTimes(idx - 1)
            If value > currentTimeValue Then
                Return idx + 1
            End If
        Next

        ' Times before the first crossing, and the case where no crossings are recorded, both map
        ' to lap 1.
        Return 1
    End Function

    ''' <summary>
    ''' Rebuilds a snapshot for one UI control: one car message per warning type, placed on the lap
    ''' after the last completed one, with empty times, location and comment. These are followed by
    ''' one message per driver per warning type.
    ''' </summary>
    Public Function GetTrackLimitsRefreshMessages(targetControlId As Guid) As List(Of Definitions.UIUpdate.Interfaces.IUIUpdateMessage)
        Dim result As New List(Of Definitions.UIUpdate.Interfaces.IUIUpdateMessage)

        For Each item In myTrackLimitsCounter
            result.Add(
                New TrackLimitsWarningUIUpdateMessage(myCarID, NumberOfLapsCompleted + 1, targetControlId,
                                                      Nothing, Nothing, item.Value, "", item.Key, "", False, ""))
        Next

        For Each driver In ListOfDrivers
            For Each drv In driver.TrackLimitsCounter
                result.Add(
                    New DriverTrackLimitsWarningUIUpdateMessage(myCarID, driver.DriverID, targetControlId,
                                                                Nothing, drv.Value, "", drv.Key, ""))
            Next
        Next

        Return result
    End Function

#End Region

End Class
