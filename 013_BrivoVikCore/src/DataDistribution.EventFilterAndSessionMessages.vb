' Applies timing messages to the shared session and scoreboard state, and decides whether the
' current event is filtered out. MassReadListOfMessages replays a stored list through the same
' per-type handlers used for live traffic, and pushes a session status snapshot to the UI manager
' after each message. The championship filter sets myEventBlockEnabled from the allow and block
' lists, and most message kinds are dropped while that flag is set. The handlers share
' myDataScoreboard, SessionInfo and the database insert queue, and they do their scoreboard and
' session work under myLockObject. Nothing is queued for the database while myRecoveryMode is set.
Imports BeldeVel.Core.NETStandard.Extensions
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports System.Collections.Generic
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.Replay

Partial Public Class DataDistribution
    Implements IUIUpdateControl

#Region "myChampionshipFilterArray"

#End Region

    ''' <summary>
    ''' Sends each message in the list to its type's handler, in list order, so later messages build
    ''' on the state earlier ones left. The ElseIf chain takes the first matching type. When
    ''' myEventBlockEnabled is True, each guarded type fails its test and matches nothing further
    ''' down, so the message is dropped. Heartbeat, car status, session info, event, competitor,
    ''' reset, race control, weather, track sector and raw text messages are handled either way. An
    ''' EventMessage in the list can change the block flag, and that affects every later message.
    ''' </summary>
    Private Sub MassReadListOfMessages(aListOfMessages As List(Of BaseTimingMessage), aWorker As BackgroundWorker, aDatabaseInformation As DatabaseInformation, aLoadPreviousSession As Boolean)
        'this is not necessarily on the ui thread or in the recov lock.
        Dim myHBM As HeartbeatMessage = Nothing

        ' Nothing entries are skipped, but they still count for progress and still trigger a UI
        ' snapshot.
        For i = 0 To aListOfMessages.Count - 1
            Dim myMessage As BaseTimingMessage = aListOfMessages(i)
            If Not myMessage Is Nothing Then
                If TypeOf myMessage Is HeartbeatMessage Then
                    ' Inside the loop heartbeats pass False. The last one is kept in myHBM so it
                    ' can be handled again with True after the loop.
                    Me.HandleHeartbeatMessage(DirectCast(myMessage, HeartbeatMessage), False)
                    myHBM = DirectCast(myMessage, HeartbeatMessage)
                ElseIf TypeOf myMessage Is CarStatusUpdateMessage Then
                    Me.HandleCarStatusMessage(DirectCast(myMessage, CarStatusUpdateMessage))
                ElseIf TypeOf myMessage Is SessionInfoMessage Then
                    ' Session info handling receives the track name, event ID, current event name
                    ' and recovery mode from this class's fields.
                    Me.HandleSessionInfoMessage(DirectCast(myMessage, SessionInfoMessage), Me.GetTrackName, myEventID, myCurrentEventName, myRecoveryMode)
                ElseIf TypeOf myMessage Is EventMessage Then
                    ' An event message can switch myEventBlockEnabled, which changes how the rest
                    ' of this list is dispatched.
                    Me.HandleEventMessage(DirectCast(myMessage, EventMessage))
                ElseIf TypeOf myMessage Is ClassInformationMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandleClassInformationMessage(DirectCast(myMessage, ClassInformationMessage))
                ElseIf TypeOf myMessage Is CompetitorMessage Then
                    Me.HandleCompetitorMessage(DirectCast(myMessage, CompetitorMessage))
                ElseIf TypeOf myMessage Is BasicTimeCrossingMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandleBasicTimeCrossingMessage(DirectCast(myMessage, BasicTimeCrossingMessage))
                ElseIf TypeOf myMessage Is SessionResultsUpdateMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandleSessionResultsUpdateMessage(DirectCast(myMessage, SessionResultsUpdateMessage))
                ElseIf TypeOf myMessage Is ResetMessage Then
                    HandleResetMessage()
                ElseIf TypeOf myMessage Is LaptimeResultsUpdateMessage AndAlso myEventBlockEnabled = False Then
                    HandleLaptimeResultUpdate(DirectCast(myMessage, LaptimeResultsUpdateMessage))
                ElseIf TypeOf myMessage Is SectorTimeResultsUpdateMessage AndAlso myEventBlockEnabled = False Then
                    HandleSectorTimeResultUpdate(DirectCast(myMessage, SectorTimeResultsUpdateMessage))
                ElseIf TypeOf myMessage Is TopSpeedResultsUpdateMessage AndAlso myEventBlockEnabled = False Then
                    HandleSpeedTrapResultUpdate(DirectCast(myMessage, TopSpeedResultsUpdateMessage))
                ElseIf TypeOf myMessage Is SpeedTrapCrossingMessage AndAlso myEventBlockEnabled = False Then
                    HandleSpeedTrapCrossingMessage(DirectCast(myMessage, SpeedTrapCrossingMessage))
                ElseIf TypeOf myMessage Is AdvTrackInformationMessage AndAlso myEventBlockEnabled = False Then
                    HandleAdvTrackInfoMessage(DirectCast(myMessage, AdvTrackInformationMessage))
                ElseIf TypeOf myMessage Is AdvSectorTimeLineCrossing AndAlso myEventBlockEnabled = False Then
                    HandleAdvSectorTimeLineCrossing(DirectCast(myMessage, AdvSectorTimeLineCrossing))
                ElseIf TypeOf myMessage Is PitInMessage AndAlso myEventBlockEnabled = False Then
                    HandlePitInMessage(DirectCast(myMessage, PitInMessage))
                ElseIf TypeOf myMessage Is PitOutMessage AndAlso myEventBlockEnabled = False Then
                    HandlePitOutMessage(DirectCast(myMessage, PitOutMessage))
                ElseIf TypeOf myMessage Is SafetyCarMessage AndAlso myEventBlockEnabled = False Then
                    HandleSafetyCarMessage(DirectCast(myMessage, SafetyCarMessage))
                ElseIf TypeOf myMessage Is DriverMessage AndAlso myEventBlockEnabled = False Then
                    HandleDriverMessage(DirectCast(myMessage, DriverMessage))
                ElseIf TypeOf myMessage Is DriverUpdateMessage AndAlso myEventBlockEnabled = False Then
                    HandleDriverUpdateMessage(DirectCast(myMessage, DriverUpdateMessage))
                ElseIf TypeOf myMessage Is GeneralRaceControlMessage Then
                    Me.HandleGeneralRaceControlMessage(DirectCast(myMessage, GeneralRaceControlMessage))
                ElseIf TypeOf myMessage Is WeatherTSMessage Then
                    Me.HandleWeatherTSMessage(DirectCast(myMessage, WeatherTSMessage))
                ElseIf TypeOf myMessage Is TrackSectorStatusMessage Then
                    Me.HandleTrackSectorStatusMessage(DirectCast(myMessage, TrackSectorStatusMessage))
                ElseIf TypeOf myMessage Is ClearPitStopFlagMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandleClearPitStopFlagMessage(DirectCast(myMessage, ClearPitStopFlagMessage))
                ElseIf TypeOf myMessage Is Communication.Messages.CarGpsPointMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandleCarGpsPointMessage(DirectCast(myMessage, Communication.Messages.CarGpsPointMessage))
                ElseIf TypeOf myMessage Is BulkCarGpsPointMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandleBulkCarGpsPointMessage(DirectCast(myMessage, BulkCarGpsPointMessage))
                ElseIf TypeOf myMessage Is Communication.Messages.CarTrackDistanceMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandleCarTrackDistanceMessage(DirectCast(myMessage, Communication.Messages.CarTrackDistanceMessage))
                ElseIf TypeOf myMessage Is KilowattMessage AndAlso myEventBlockEnabled = False Then
                    HandleKilowattMessage(DirectCast(myMessage, KilowattMessage))
                ElseIf TypeOf myMessage Is AttackModeMessage AndAlso myEventBlockEnabled = False Then
                    HandleAttackModeMessage(DirectCast(myMessage, AttackModeMessage))
                ElseIf TypeOf myMessage Is StintTyresMessage AndAlso myEventBlockEnabled = False Then
                    HandleStintTyresMessage(DirectCast(myMessage, StintTyresMessage))
                ElseIf TypeOf myMessage Is PushToPassMessage AndAlso myEventBlockEnabled = False Then
                    HandlePushToPassMessage(DirectCast(myMessage, PushToPassMessage))
                ElseIf TypeOf myMessage Is JokerMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandleJokerMessage(DirectCast(myMessage, JokerMessage))
                ElseIf TypeOf myMessage Is BasicTowInformationMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandleBasicTowInformationMessage(DirectCast(myMessage, BasicTowInformationMessage))
                ElseIf TypeOf myMessage Is IndyCarQualifyingMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandleIndyCarQualifyingMessage(DirectCast(myMessage, IndyCarQualifyingMessage))
                ElseIf TypeOf myMessage Is PitCommitBlendMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandlePitCommitBlendMessage(DirectCast(myMessage, PitCommitBlendMessage))
                ElseIf TypeOf myMessage Is ChampionshipPointsMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandleChampionshipPointsMessage(DirectCast(myMessage, ChampionshipPointsMessage))
                ElseIf TypeOf myMessage Is LapsLedMessage AndAlso myEventBlockEnabled = False Then
                    HandleLapsLedMessage(DirectCast(myMessage, LapsLedMessage))
                ElseIf TypeOf myMessage Is TrackLimitsWarningMessage AndAlso myEventBlockEnabled = False Then
                    HandleTrackLimitsWarningMessage(DirectCast(myMessage, TrackLimitsWarningMessage))
                ElseIf TypeOf myMessage Is DeletedLapMessage AndAlso myEventBlockEnabled = False Then
                    HandleDeletedLapMessage(DirectCast(myMessage, DeletedLapMessage))
                ElseIf TypeOf myMessage Is PositionUpdateMessage AndAlso myEventBlockEnabled = False Then
                    HandlePositionUpdateMessage(DirectCast(myMessage, PositionUpdateMessage))
                ElseIf TypeOf myMessage Is BulkTimingMessage AndAlso myEventBlockEnabled = False Then
                    HandleBulkTimingMessage(DirectCast(myMessage, BulkTimingMessage))
                ElseIf TypeOf myMessage Is SignallingMessage AndAlso myEventBlockEnabled = False Then
                    HandleSignallingMessage(DirectCast(myMessage, SignallingMessage))
                ElseIf TypeOf myMessage Is BrivoVik.Core.Definitions.Communication.Implementation.Messages.TimingFeedResultsMessage AndAlso myEventBlockEnabled = False Then
                    HandleTimingFeedResultsMessage(DirectCast(myMessage, BrivoVik.Core.Definitions.Communication.Implementation.Messages.TimingFeedResultsMessage))
                ElseIf TypeOf myMessage Is BulkProcessingNotificationMessage AndAlso myEventBlockEnabled = False Then
                    Me.HandleBulkProcessingNotificationMessage(DirectCast(myMessage, BulkProcessingNotificationMessage))
                ElseIf TypeOf myMessage Is RawTextMessage Then
                    ' Raw text is not given to a handler. It is wrapped with the current session
                    ' ID and its socket ID and queued as a database insert.
                    Dim rawTextMessage As DB_RawTextMessage = New DB_RawTextMessage(DirectCast(myMessage, RawTextMessage).MessageString, (DirectCast(myMessage, RawTextMessage)).MessageTime, Me.SessionInfo.CurrentSessionID, DirectCast(myMessage, RawTextMessage).SocketId)
                    ' The wrapper was just constructed, so in practice only myRecoveryMode stops
                    ' the insert.
                    If (Not (rawTextMessage) Is Nothing And Not myRecoveryMode) Then
                        myDatabaseSharedMem.AddInsertMessageToQueue(rawTextMessage)
                    End If
                End If
            End If

            ' Progress is reported only on every hundredth index, starting at index 0, and only
            ' when a worker that reports progress was supplied.
            If Not aWorker Is Nothing AndAlso aWorker.WorkerReportsProgress = True And i Mod 100 = 0 Then
                ' Maps list position into the 25 to 50 range. For example, i = 500 of 1000 gives
                ' 0.5 * 100 / 4 + 25 = 37.5, which becomes 38 on conversion to Integer. Index 0
                ' reports 25.
                Dim myNum As Integer = (i / aListOfMessages.Count * 100) / 4 + 25
                aWorker.ReportProgress(myNum)
            End If
            ' With UI updates blocked, anything the handlers queued for the UI is discarded after
            ' each message.
            If BLOCK_UI_UPDATE_MESSAGES = True Then
                myUIUpdateManager.ClearUIUpdateQueue()
            End If

            ' A full session status snapshot goes out after every message, whether or not it was
            ' handled. It includes the current block flag, so the UI sees filter changes made
            ' during the replay.
            myUIUpdateManager.UpdateDataThreadItems(New SessionStatusUIUpdateMessage(
                Me.SessionInfo.CurrentSessionID,
                Me.SessionInfo.SessionName,
                Me.SessionInfo.UserAppliedSessionName,
                Me.SessionInfo.SessionTime,
                Me.SessionInfo.GreenTime,
                Me.SessionInfo.YellowTime,
                Me.SessionInfo.RedTime,
                Me.SessionInfo.GetTrackStatus,
                Me.SessionInfo.TimeRemaining,
                Me.SessionInfo.SecondsSinceLastTrackStatusChange,
                Me.SessionInfo.SecondsSinceLastCarOnTrackMessage,
                Me.SessionInfo.GetTimeOfDaySkewSeconds,
                Me.SessionInfo.TimeOfDay,
                myEventBlockEnabled,
                Me.SessionInfo.LastYellowFlagStartTime,
                Me.SessionInfo.LastYellowFlagEndTime,
                Me.SessionInfo.NumberOfLapsRemaining,
                Me.SessionInfo.UTCOffset,
                SessionInfo.GetSessionLength(),
                SessionInfo.CurrentSessionType,
                Me.SessionInfo.PitEntryLightStatus,
                Me.SessionInfo.PitExitLightStatus,
                Me.SessionInfo.SessionTimeOfDayMode,
                Me.SessionInfo.SessionStartTime), myFlashFlag, myDataScoreboard.ListOfCars,
            myDataScoreboard.CategoryList, myTrackInformation, myDataScoreboard, Me.StatsSettingsContainer)
        Next
        ' Handling the final heartbeat again, with the flag True, means the session timing ends on
        ' the last heartbeat's values after the loop.
        If Not myHBM Is Nothing Then
            HandleHeartbeatMessage(myHBM, True)
        End If
    End Sub

#Region "Event Filtering"

    ''' <summary>
    ''' Stores the new allow list, block list and enabled flag, then recomputes the block state
    ''' straight away against the current event name.
    ''' </summary>
    Public Sub HandleChampionshipFilterStringChanged(aFilterString As String(), aBlockString As String(), anIsEnabled As Boolean)
        ' The arrays are stored by reference, so later changes made by the caller to these arrays
        ' are visible here.
        myChampFilterString = aFilterString
        myChampFilterBlockString = aBlockString
        myIsChampFilterEnabled = anIsEnabled
        SetEventFilterArray()
        UpdateChampionshipFilter()
    End Sub

    ''' <summary>
    ''' Both filter arrays are the same array objects as the championship strings. This only copies
    ''' references.
    ''' </summary>
    Private Sub SetEventFilterArray()
        myEventFilterArray = myChampFilterString
        myEventFilterBlockArray = myChampFilterBlockString
    End Sub

    ''' <summary>
    ''' Matching is done against myCurrentEventName, using case-sensitive substring containment. A
    ''' Nothing list allows nothing. A list whose entries are all empty or Nothing allows every
    ''' event. Otherwise the event must contain at least one non-empty entry. Example: {"", "GT"}
    ''' with "Spring GT Cup" returns True, and {"gt"} with the same name returns False.
    ''' </summary>
    Private Function IsEventAllowed(anEventName As String) As Boolean
        If myEventFilterArray Is Nothing Then
            ' Assigning to the function name without returning makes this branch fall through to
            ' End Function and return False.
            IsEventAllowed = False
        ElseIf myEventFilterArray.Where(Function(x) Not String.IsNullOrEmpty(x)).Count = 0 Then
            Return True
        Else
            For i = 0 To myEventFilterArray.Count - 1
                If Not String.IsNullOrEmpty(myEventFilterArray(i)) AndAlso myCurrentEventName.Contains(myEventFilterArray(i)) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' This mirrors IsEventAllowed, but missing or empty lists block nothing. Any non-empty entry
    ''' contained in myCurrentEventName blocks the event. Example: block list {"Test"} with "Test
    ''' Day 2" returns True.
    ''' </summary>
    Private Function IsEventBlocked(anEventName As String) As Boolean
        If myEventFilterBlockArray Is Nothing Then
            IsEventBlocked = False
        ElseIf myEventFilterBlockArray.Where(Function(x) Not String.IsNullOrEmpty(x)).Count = 0 Then
            Return False
        Else
            For i = 0 To myEventFilterBlockArray.Count - 1
                If Not String.IsNullOrEmpty(myEventFilterBlockArray(i)) AndAlso myCurrentEventName.Contains(myEventFilterBlockArray(i)) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' Works out myEventBlockEnabled under the shared lock. A disabled filter never blocks, and a
    ''' block-list match wins over an allow-list match. Example: with allow {"GT"}, block {"Test"}
    ''' and event "GT Test", the event is blocked.
    ''' </summary>
    Private Sub UpdateChampionshipFilter()
        SyncLock myLockObject
            ' The previous value is kept so the code can tell when blocking has just been lifted.
            Dim myPrevEventBlockEnabled As Boolean = myEventBlockEnabled
            If Not myIsChampFilterEnabled Then
                myEventBlockEnabled = False
            ElseIf IsEventBlocked(myCurrentEventName) Then
                myEventBlockEnabled = True
            ElseIf Not IsEventAllowed(myCurrentEventName) Then
                myEventBlockEnabled = True
            Else
                myEventBlockEnabled = False
            End If

            ' The initialization flag is set only on a True to False transition. Turning blocking
            ' on, or keeping it unchanged, leaves the flag alone.
            If myEventBlockEnabled = False AndAlso Not myPrevEventBlockEnabled = myEventBlockEnabled Then
                myCommunicationSharedMem.SetInitializationFlag()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The filter is re-evaluated only when the event name actually changes, so repeated event
    ''' messages with the same name cost nothing.
    ''' </summary>
    Private Sub HandleEventMessage(aMessage As EventMessage)
        If Not myCurrentEventName = aMessage.EventName Then
            myCurrentEventName = aMessage.EventName
            UpdateChampionshipFilter()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Public entry point that takes myLockObject around the reset. The private HandleResetMessage
    ''' does not lock, and the bulk replay calls it directly.
    ''' </summary>
    Public Sub HandleResetMessagePublic()
        SyncLock myLockObject
            HandleResetMessage()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The qualifying cache is cleared before the uninitialized-session check, so it is emptied
    ''' even when the rest of the reset is skipped. Exit Sub inside SyncLock still releases the
    ''' lock.
    ''' </summary>
    Private Sub HandleSessionResetMessage(message As SessionResetUpdateMessage)
        SyncLock myLockObject
            _indyCarQualifyingCache.Clear()
            If Me.SessionInfo.SessionMode = SessionInformation.SessionModeEnum.UninitializedSession Then
                Exit Sub
            End If
            ' A new session is started only when the message asks for one. The scoreboard reset
            ' and the UI reset notice happen in both cases.
            If message.CreateNewSession = True Then
                CarryOutResetPublic()
            End If
            myDataScoreboard.ResetSession()
            SendUIUpdateMessage(New ResetSessionUIUpdateMessage)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resets the data without starting a new session. It relies on the caller for locking.
    ''' </summary>
    Private Sub HandleResetMessage()
        CarryOutReset_NoNewSession(True)
    End Sub

    ''' <summary>
    ''' The one-argument overload is the one used for live heartbeats, and it always passes True.
    ''' </summary>
    Public Sub HandleHeartbeatMessage(message As HeartbeatMessage)
        HandleHeartbeatMessage(message, True)
    End Sub

    ''' <summary>
    ''' Copies heartbeat timing into SessionInfo under the lock. Each time value is applied only
    ''' when it is positive and valid, so zero or invalid fields keep the values from earlier
    ''' heartbeats. The green, yellow and red times also need a positive session time.
    ''' </summary>
    Public Sub HandleHeartbeatMessage(message As HeartbeatMessage, shouldRaiseEvent As Boolean)
        SyncLock myLockObject
            ' Laps remaining is copied on every heartbeat, with no validity check.
            Me.SessionInfo.NumberOfLapsRemaining = message.LapsToGo

            If message.TimeToGo > 0 AndAlso message.TimeToGo.IsValid = True Then
                Me.SessionInfo.SetTimeRemaining(message.TimeToGo)
            End If
            If message.SessionTime > 0 AndAlso message.SessionTime.IsValid = True Then
                Me.SessionInfo.SetSessionTime(message.SessionTime)
            End If
            If message.TimeOfDay > 0 AndAlso message.TimeOfDay.IsValid = True Then
                Me.SessionInfo.SetTimeOfDay(message.TimeOfDay)
            End If
            ' Time correlation needs both time of day and session time to be positive, and the
            ' message must also flag itself as usable for correlation.
            If message.TimeOfDay > 0 AndAlso message.SessionTime > 0 Then
                If message.IsValidForTimeCorrelation = True Then
                    Me.SessionInfo.UpdateTimeCorrelationValues(message.TimeOfDay, message.SessionTime)
                End If
            End If
            If message.GreenTime > 0 AndAlso message.SessionTime > 0 Then
                Me.SessionInfo.SetGreenTime(message.GreenTime)
            End If
            If message.YellowTime > 0 AndAlso message.SessionTime > 0 Then
                Me.SessionInfo.SetYellowTime(message.YellowTime)
            End If
            If message.RedTime > 0 AndAlso message.SessionTime > 0 Then
                Me.SessionInfo.SetRedTime(message.RedTime)
            End If

            ' An Unknown_None status changes nothing on the track. It is passed to
            ' HandleIgnoredTrackStatus instead.
            If Not message.TrackStatus = eTrackStatus.Unknown_None Then
                Dim mySessionTime As Double
                ' Uses the heartbeat's own session time when it has one, and otherwise
                ' SessionInfo's corrected session time. Example: a SessionTime of 0 falls back to
                ' GetCorrectedSessionTime.
                If message.SessionTime > 0 Then
                    mySessionTime = message.SessionTime
                Else
                    mySessionTime = Me.SessionInfo.GetCorrectedSessionTime
                End If

                ' The previous status is read before SetTrackStatus changes it, so a move away
                ' from chequered can be detected.
                Dim previousTrackStatus As eTrackStatus = Me.SessionInfo.GetTrackStatus()
                ' The follow-up work runs only when SetTrackStatus returns True.
                If (Me.SessionInfo.SetTrackStatus(message.TrackStatus, myRecoveryMode, mySessionTime)) Then
                    If message.TrackStatus = eTrackStatus.Green Then
                        myDataScoreboard.RetireSafetyCar()
                    End If
                    ' Going from chequered back to green or yellow marks every car as not
                    ' finished, stamped with the chosen session time and the corrected time of
                    ' day.
                    If previousTrackStatus = eTrackStatus.Chequered Then
                        If message.TrackStatus = eTrackStatus.Green OrElse message.TrackStatus = eTrackStatus.Yellow Then
                            myDataScoreboard.SetAllCarsToNotFinished(mySessionTime, Me.SessionInfo.GetCorrectedTimeOfDay())
                        End If
                    End If
                    SendUIUpdateMessage(
                        New TrackStatusChangedUIUpdateMessage(
                            Me.SessionInfo.GetTrackStatus,
                            mySessionTime,
                            Me.SessionInfo.GetTimeOfDayFromSessionTime(mySessionTime)))
                End If

                ' This runs whether or not SetTrackStatus reported a change, so every red
                ' heartbeat refreshes the scoreboard's red record whenever one exists.
                If message.TrackStatus = eTrackStatus.Red Then
                    If Me.SessionInfo.CurrentTrackStatusRecord IsNot Nothing Then
                        myDataScoreboard.UpdateCurrentRedTrackStatusRecord(Me.SessionInfo.CurrentTrackStatusRecord)
                    End If
                End If
            Else
                Me.SessionInfo.HandleIgnoredTrackStatus(myRecoveryMode, message.SessionTime)
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' Passes the message straight to the scoreboard under the shared lock.
    ''' </summary>
    Public Sub HandleCarStatusMessage(message As CarStatusUpdateMessage)
        SyncLock myLockObject
            myDataScoreboard.HandleCarStatusMessage(message)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Categories with an empty ID are ignored. Only the scoreboard call is locked, and the
    ''' database queue and UI message follow outside the lock.
    ''' </summary>
    Public Sub HandleClassInformationMessage(message As ClassInformationMessage)
        If Not message.ClassID = "" Then

            Dim myFunctionReturn As Integer
            SyncLock myLockObject
                myFunctionReturn = myDataScoreboard.HandleCategoryMessage(message)
            End SyncLock
            ' Only a newly added or reactivated category is written to the database and sent to
            ' the UI. Other results end the call silently.
            If myFunctionReturn = Globals.FunctionReturn.ItemAdded Or myFunctionReturn = Globals.FunctionReturn.ItemActivated Then
                Dim myDBCategoryMessage As DB_CategoryMessage
                myDBCategoryMessage = New DB_CategoryMessage(message.ClassID, message.ClassDescription, SessionInfo.CurrentSessionID.ToString)
                If (Not (myDBCategoryMessage) Is Nothing And Not myRecoveryMode) Then
                    Me.myDatabaseSharedMem.AddInsertMessageToQueue(myDBCategoryMessage)
                End If
                ' The colour comes from the scoreboard's category list after the update. If no
                ' entry has this ID, no UI message is sent.
                Dim myCategory As CategoryCorrelationItem = myDataScoreboard.CategoryList.FirstOrDefault(Function(x) x.CategoryID = message.ClassID)
                If Not myCategory Is Nothing Then
                    SendUIUpdateMessage(New CategoryUIUpdateMessage(message.ClassID, myCategory.ClassColor))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Competitors with a Nothing or empty ID are ignored. An empty category is rewritten to
    ''' "Unknown" on the message itself before the scoreboard sees it.
    ''' </summary>
    Public Sub HandleCompetitorMessage(message As CompetitorMessage)
        If String.IsNullOrEmpty(message.CompetitorID) = False Then
            If message.CategoryID = "" Then
                message.CategoryID = "Unknown"
            End If

            Dim myReturnTuple As HandleCompetitorMessageReturnItem
            SyncLock myLockObject
                ' Passes Not BLOCK_UI_UPDATE_MESSAGES so the scoreboard knows whether UI updates
                ' are wanted.
                myReturnTuple = myDataScoreboard.HandleCompetitorMessage(message, SessionInfo.CurrentSessionID, myDatabaseSharedMem, myRecoveryMode, StatsSettingsContainer, Me.OptionsSettingsContainer.CarMakesOrTeamsColours, Me.OptionsSettingsContainer.DefaultColouringMode, Not (BLOCK_UI_UPDATE_MESSAGES))
            End SyncLock

            ' An added or reactivated car is queued as a database insert. It uses the scoreboard's
            ' car ID and current category, plus the transponder, team and make from the message.
            If myReturnTuple.FunctionReturn = Globals.FunctionReturn.ItemAdded Or myReturnTuple.FunctionReturn = Globals.FunctionReturn.ItemActivated Then
                Dim myDBCar As DB_CarMessage
                ' The car ID is passed for both the first and third arguments.
                myDBCar = New DB_CarMessage(myReturnTuple.CarDataItemUpdated.CarID, myReturnTuple.CarDataItemUpdated.CurrentCategoryID,
                                            myReturnTuple.CarDataItemUpdated.CarID, message.TransponderNumber, SessionInfo.CurrentSessionID.ToString,
                                            CleanIgnoreString(message.TeamName), CleanIgnoreString(message.CarMake))
                If (Not (myDBCar) Is Nothing And Not myRecoveryMode) Then
                    Me.myDatabaseSharedMem.AddInsertMessageToQueue(myDBCar)
                    Exit Sub
                End If
            ElseIf myReturnTuple.FunctionReturn = Globals.FunctionReturn.ItemUpdatedDatabaseUpdateRequired Then ' We need to update a car
                Dim myDBCarUpdateMessage As DB_CarUpdateMessage
                myDBCarUpdateMessage = New DB_CarUpdateMessage(myReturnTuple.CarDataItemUpdated.CarID, myReturnTuple.CarDataItemUpdated.CurrentCategoryID,
                                                               myReturnTuple.CarDataItemUpdated.OriginalCarMake, SessionInfo.CurrentSessionID)
                If (Not (myDBCarUpdateMessage) Is Nothing And Not myRecoveryMode) Then
                    Me.myDatabaseSharedMem.AddUpdateMessageToQueue(myDBCarUpdateMessage)
                End If
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes every occurrence of the fixed marker token. A Nothing argument raises
    ''' NullReferenceException from Replace.
    ''' </summary>
    Private Shared Function CleanIgnoreString(aString As String) As String
        Return aString.Replace("%^&*&^%", "")
    End Function


    ''' <summary>
    ''' With no As clause, the return type is Object, so callers get the CarDataItem typed as
    ''' Object. The lookup runs under the shared lock.
    ''' </summary>
    Public Function GetCarDataItemByID(aCarId As String)
        Dim myReturnValue As CarDataItem = Nothing
        SyncLock myLockObject
            myReturnValue = myDataScoreboard.GetCarDataItemByID(aCarId)
        End SyncLock
        Return myReturnValue
    End Function

End Class
