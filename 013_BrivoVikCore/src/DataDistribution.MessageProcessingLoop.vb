' Runs the data thread's periodic pass: a timer callback drains timing messages queued in shared
' memory, forwards each to the communication server, routes it by runtime type to a handler, and
' pushes a session-status snapshot to the UI update manager. A loop counter staggers the work.
' Messages are drained on odd ticks, the database inbox and track-status segments are refreshed
' every fifth tick, and the estimated-time-remaining recalculation runs when the counter reaches
' 100, after which it wraps to 0. The timer is re-armed as a single 100 ms shot after each pass's
' work is done. While the event block flag is set, most competitor and timing messages are
' dropped, but heartbeat, session, reset, race control, weather and track sector messages still
' pass. Leftover queued messages can be bulk-read through MassReadListOfMessages.
Imports System.Threading
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports Utility_Functions

Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Configuration
Imports BrivoVik.Core.Definitions.Logging
Imports BrivoVik.Core.Definitions.DataContainers

Imports VALRAVIA.RIS.Networking

Imports BrivoVik.Core.Definitions.Communication.Messages
Imports GalveZa.Core.Definitions.Communication.Messages

Imports BrivoVik.DAL

Imports utility_functions.Conversion
Imports System.Drawing

Imports BrivoVik.Core.Definitions.Enums.ConfigurationProperty
Imports System.Text.Json
Imports BrivoVik.Core.Statistics

Partial Public Class DataDistribution
    Implements Definitions.UIUpdate.Interfaces.IUIUpdateControl

    ' Track information

#Region "Message Processing Loop"

    ''' <summary>
    ''' Timer callback; state is not used. The counter runs 0 to 100 and then wraps, so one cycle
    ''' has 101 ticks: 50 odd ticks drain messages (1, 3, ..., 99), and 21 ticks (0, 5, ..., 100)
    ''' fetch the database inbox. Because tick 100 is followed by tick 0, the inbox fetch and
    ''' segment update run on two passes in a row at each wrap.
    ''' </summary>
    Public Sub MessageProcessingMainLoop(state As Object)
        Try
            ' Draining happens only on odd ticks, roughly every second pass of the timer.
            If myScoreboardLoopCounter Mod 2 = 1 Then
                Dim lMessages As List(Of BaseTimingMessage)
                ' The call can return Nothing, which skips the per-message loop but still reaches
                ' the snapshot push below.
                lMessages = myCommunicationSharedMem.GetMessagesFromQueue()
                If Not lMessages Is Nothing Then
                    For Each lMessage As BaseTimingMessage In lMessages
                        If Not lMessage Is Nothing Then
                            If Not myCommunicationServer Is Nothing Then
                                ' The server receives the message before local processing, so it
                                ' sees it even if a local handler later throws. When no server
                                ' exists the message is only processed locally.
                                myCommunicationServer.HandleBaseTimingMessage(lMessage)
                            End If

                            ' Dispatch by message type; exceptions are caught inside, so one bad
                            ' message does not stop the rest of the list.
                            SingleMessageProcessing(lMessage)
                        End If
                        ' This block sits outside the null check, so a Nothing entry in the list
                        ' still clears the queue and pushes a snapshot.
                        If BLOCK_UI_UPDATE_MESSAGES Then
                            'Messages shoud only be pushed while normal processing
                            'are disabled after log reading pauses
                            myUIUpdateManager.ClearUIUpdateQueue()
                        End If
                        ' A full session-status snapshot with scoreboard, car list, categories and
                        ' track information is queued after every list entry, so the UI can follow
                        ' state changes message by message.
                        myUIUpdateManager.UpdateDataThreadItems(New Definitions.UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage(SessionInfo.CurrentSessionID, SessionInfo.SessionName, SessionInfo.UserAppliedSessionName, SessionInfo.SessionTime, SessionInfo.GreenTime, SessionInfo.YellowTime, SessionInfo.RedTime, SessionInfo.GetTrackStatus(), SessionInfo.TimeRemaining, SessionInfo.SecondsSinceLastTrackStatusChange(), SessionInfo.SecondsSinceLastCarOnTrackMessage(), SessionInfo.GetTimeOfDaySkewSeconds(), SessionInfo.TimeOfDay, myEventBlockEnabled, SessionInfo.LastYellowFlagStartTime, SessionInfo.LastYellowFlagEndTime, SessionInfo.NumberOfLapsRemaining, SessionInfo.UTCOffset, SessionInfo.GetSessionLength(), SessionInfo.CurrentSessionType, SessionInfo.PitEntryLightStatus, SessionInfo.PitExitLightStatus, SessionInfo.SessionTimeOfDayMode, SessionInfo.SessionStartTime), myFlashFlag, myDataScoreboard.ListOfCars, myDataScoreboard.CategoryList, myTrackInformation, myDataScoreboard, StatsSettingsContainer)
                    Next
                End If

                ' Clearing again here covers the pass where no list was returned.
                If BLOCK_UI_UPDATE_MESSAGES Then
                    'Messages shoud only be pushed while normal processing
                    'are disabled after log reading pauses
                    myUIUpdateManager.ClearUIUpdateQueue()
                End If

                ' One more snapshot is pushed on every odd tick, even with an empty queue, so
                ' timers such as time remaining keep refreshing while no messages arrive.
                myUIUpdateManager.UpdateDataThreadItems(New Definitions.UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage(SessionInfo.CurrentSessionID, SessionInfo.SessionName, SessionInfo.UserAppliedSessionName, SessionInfo.SessionTime, SessionInfo.GreenTime, SessionInfo.YellowTime, SessionInfo.RedTime, SessionInfo.GetTrackStatus(), SessionInfo.TimeRemaining, SessionInfo.SecondsSinceLastTrackStatusChange(), SessionInfo.SecondsSinceLastCarOnTrackMessage(), SessionInfo.GetTimeOfDaySkewSeconds(), SessionInfo.TimeOfDay, myEventBlockEnabled, SessionInfo.LastYellowFlagStartTime, SessionInfo.LastYellowFlagEndTime, SessionInfo.NumberOfLapsRemaining, SessionInfo.UTCOffset, SessionInfo.GetSessionLength(), SessionInfo.CurrentSessionType, SessionInfo.PitEntryLightStatus, SessionInfo.PitExitLightStatus, SessionInfo.SessionTimeOfDayMode, SessionInfo.SessionStartTime), myFlashFlag, myDataScoreboard.ListOfCars, myDataScoreboard.CategoryList, myTrackInformation, myDataScoreboard, StatsSettingsContainer)
            End If

            If myScoreboardLoopCounter Mod 5 = 0 Then
                ' Every fifth tick, including ticks 0 and 100.
                myDbInbox.FetchAndTryPushMessages()
                ' The segment rebuild runs under myLockObject, the same lock held around the
                ' race-finish recalculation below.
                SyncLock myLockObject
                    SessionInfo.UpdateTrackStatusSegments()
                End SyncLock
            End If

            ' When it is exactly 100, the counter is reset here rather than incremented, which
            ' keeps it in 0 to 100.
            If myScoreboardLoopCounter = 100 Then
                myScoreboardLoopCounter = 0
                SyncLock myLockObject
                    ' The recalculation runs only in race mode and only when the scoreboard has
                    ' flagged that a reset is required. Otherwise the wrap does nothing more.
                    If myDataScoreboard.RaceFinishCalculationResetRequired AndAlso myDataScoreboard.IsRaceMode Then
                        myDataScoreboard.RunEstimatedTimeRemainingCalculation()
                    End If
                End SyncLock
            Else
                ' If an exception is thrown earlier in the pass, this increment is skipped, so the
                ' next pass repeats the same tick's stages.
                myScoreboardLoopCounter += 1
            End If

        Catch ex As Exception
            ' Any failure ends the rest of this pass, but the timer re-arm below still runs
            ' because it is outside the Try.
            logger.Error(ex, "{6E5135C5-CC66-4B98-B6CE-0145C9C9B9AE}", "Unhndled exception in scoreboard data thread")
        End Try
        ' A due time of 100 ms with period -1 (Timeout.Infinite) fires once. Clearing
        ' myContinueScoreboardTimer ends the loop after the current pass.
        If myContinueScoreboardTimer Then
            myScoreboardTimer.Change(100, -1)
        End If
    End Sub

    ''' <summary>
    ''' Handle incoming message
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Private Sub SingleMessageProcessing(ByVal message As BaseTimingMessage)
        ' Nothing is ignored silently.
        If Not message Is Nothing Then
            ' The branches are tested in order and the first match wins. A type listed after one
            ' of its base types would go to the base type's handler.
            Try
                ' Here we need to switch on the actual message type and print out the relevent data
                If TypeOf (message) Is HeartbeatMessage Then
                    ' Heartbeat, car status, session info and event messages are handled even
                    ' while the event block is enabled.
                    HandleHeartbeatMessage(message)

                ElseIf TypeOf (message) Is BrivoVik.Core.Definitions.Communication.Implementation.Messages.CarStatusUpdateMessage Then
                    HandleCarStatusMessage(message)

                ElseIf TypeOf (message) Is SessionInfoMessage Then
                    ' Session info also needs the current track name, event id, event name and
                    ' recovery mode flag, which the other handlers do not take.
                    HandleSessionInfoMessage(message, GetTrackName(), myEventID, myCurrentEventName, myRecoveryMode)

                ElseIf TypeOf (message) Is EventMessage Then
                    HandleEventMessage(message)

                ElseIf TypeOf (message) Is ClassInformationMessage AndAlso Not myEventBlockEnabled Then
                    ' Class, competitor, crossing and result messages are dropped without logging
                    ' while myEventBlockEnabled is set.
                    HandleClassInformationMessage(message)

                ElseIf TypeOf (message) Is CompetitorMessage AndAlso Not myEventBlockEnabled Then
                    HandleCompetitorMessage(message)

                ElseIf TypeOf (message) Is BasicTimeCrossingMessage AndAlso Not myEventBlockEnabled Then
                    HandleBasicTimeCrossingMessage(message)

                ElseIf TypeOf (message) Is SessionResultsUpdateMessage AndAlso Not myEventBlockEnabled Then
                    HandleSessionResultsUpdateMessage(message)

                ElseIf TypeOf (message) Is ResetMessage Then
                    ' Reset carries no payload here; only the message type triggers the handler.
                    HandleResetMessage()

                ElseIf TypeOf (message) Is SessionResetUpdateMessage Then
                    ' Session reset is not gated by the event block.
                    HandleSessionResetMessage(message)


                ElseIf TypeOf (message) Is LaptimeResultsUpdateMessage AndAlso Not myEventBlockEnabled Then
                    HandleLaptimeResultUpdate(message)


                ElseIf TypeOf (message) Is SectorTimeResultsUpdateMessage AndAlso Not myEventBlockEnabled Then
                    HandleSectorTimeResultUpdate(message)


                ElseIf TypeOf (message) Is TopSpeedResultsUpdateMessage AndAlso Not myEventBlockEnabled Then
                    HandleSpeedTrapResultUpdate(message)

                ElseIf TypeOf (message) Is AdvTrackInformationMessage AndAlso Not myEventBlockEnabled Then
                    HandleAdvTrackInfoMessage(message)

                ElseIf TypeOf (message) Is AdvSectorTimeLineCrossing AndAlso Not myEventBlockEnabled Then
                    HandleAdvSectorTimeLineCrossing(message)

                ElseIf TypeOf (message) Is SpeedTrapCrossingMessage AndAlso Not myEventBlockEnabled Then
                    HandleSpeedTrapCrossingMessage(message)

                ElseIf TypeOf (message) Is PitInMessage AndAlso Not myEventBlockEnabled Then
                    HandlePitInMessage(message)

                ElseIf TypeOf (message) Is PitOutMessage AndAlso Not myEventBlockEnabled Then
                    HandlePitOutMessage(message)

                ElseIf TypeOf (message) Is SafetyCarMessage AndAlso Not myEventBlockEnabled Then
                    HandleSafetyCarMessage(message)

                ElseIf TypeOf (message) Is DriverMessage AndAlso Not myEventBlockEnabled Then
                    HandleDriverMessage(message)

                ElseIf TypeOf (message) Is DriverUpdateMessage AndAlso Not myEventBlockEnabled Then
                    HandleDriverUpdateMessage(message)

                ElseIf TypeOf (message) Is GeneralRaceControlMessage Then
                    ' Race control, weather and track sector status always pass, whatever the
                    ' event block flag says.
                    HandleGeneralRaceControlMessage(message)

                ElseIf TypeOf (message) Is WeatherTSMessage Then
                    HandleWeatherTSMessage(message)

                ElseIf TypeOf (message) Is TrackSectorStatusMessage Then
                    HandleTrackSectorStatusMessage(message)

                ElseIf TypeOf (message) Is ClearPitStopFlagMessage AndAlso Not myEventBlockEnabled Then
                    ' Clearing the pit stop flag is gated by the event block like the pit in and
                    ' pit out messages.
                    HandleClearPitStopFlagMessage(message)

                ElseIf TypeOf (message) Is BrivoVik.Core.Definitions.Communication.Messages.CarGpsPointMessage AndAlso Not myEventBlockEnabled Then
                    ' Single GPS points and bulk GPS batches have separate handlers; both are
                    ' gated by the event block.
                    HandleCarGpsPointMessage(message)
                ElseIf TypeOf (message) Is BrivoVik.Core.Definitions.Communication.Implementation.Messages.BulkCarGpsPointMessage AndAlso Not myEventBlockEnabled Then
                    HandleBulkCarGpsPointMessage(message)
                ElseIf TypeOf (message) Is BrivoVik.Core.Definitions.Communication.Messages.CarTrackDistanceMessage AndAlso Not myEventBlockEnabled Then
                    HandleCarTrackDistanceMessage(message)
                ElseIf TypeOf (message) Is LoopCrossingMessage AndAlso Not myEventBlockEnabled Then
                    HandleLoopCrossingMessage(message)

                ElseIf TypeOf (message) Is KilowattMessage AndAlso Not myEventBlockEnabled Then
                    HandleKilowattMessage(message)

                ElseIf TypeOf (message) Is AttackModeMessage AndAlso Not myEventBlockEnabled Then
                    HandleAttackModeMessage(message)

                ElseIf TypeOf (message) Is StintTyresMessage AndAlso Not myEventBlockEnabled Then
                    HandleStintTyresMessage(message)

                ElseIf TypeOf (message) Is PushToPassMessage AndAlso Not myEventBlockEnabled Then
                    HandlePushToPassMessage(message)

                ElseIf TypeOf (message) Is JokerMessage AndAlso Not myEventBlockEnabled Then
                    HandleJokerMessage(message)

                ElseIf TypeOf (message) Is BasicTowInformationMessage AndAlso Not myEventBlockEnabled Then
                    HandleBasicTowInformationMessage(message)
                ElseIf TypeOf (message) Is IndyCarQualifyingMessage AndAlso Not myEventBlockEnabled Then
                    HandleIndyCarQualifyingMessage(message)
                ElseIf TypeOf (message) Is PitCommitBlendMessage AndAlso Not myEventBlockEnabled Then
                    HandlePitCommitBlendMessage(message)
                ElseIf TypeOf (message) Is ChampionshipPointsMessage AndAlso Not myEventBlockEnabled Then
                    HandleChampionshipPointsMessage(message)

                ElseIf TypeOf (message) Is LapsLedMessage AndAlso Not myEventBlockEnabled Then
                    HandleLapsLedMessage(message)
                ElseIf TypeOf (message) Is TrackLimitsWarningMessage AndAlso Not myEventBlockEnabled Then
                    HandleTrackLimitsWarningMessage(message)

                ElseIf TypeOf (message) Is DeletedLapMessage AndAlso Not myEventBlockEnabled Then
                    HandleDeletedLapMessage(message)

                ElseIf TypeOf (message) Is PositionUpdateMessage AndAlso Not myEventBlockEnabled Then
                    HandlePositionUpdateMessage(message)
                ElseIf TypeOf (message) Is BulkTimingMessage AndAlso Not myEventBlockEnabled Then
                    ' Bulk timing and timing feed results are routed like single messages, subject
                    ' to the same block.
                    HandleBulkTimingMessage(message)
                ElseIf TypeOf (message) Is SignallingMessage AndAlso Not myEventBlockEnabled Then
                    HandleSignallingMessage(message)
                ElseIf TypeOf (message) Is BrivoVik.Core.Definitions.Communication.Implementation.Messages.TimingFeedResultsMessage AndAlso Not myEventBlockEnabled Then
                    HandleTimingFeedResultsMessage(message)

                ElseIf TypeOf (message) Is BrivoVik.Core.Definitions.Communication.Messages.BulkProcessingNotificationMessage AndAlso Not myEventBlockEnabled Then
                    ' Bulk processing notifications are also skipped while the event block is
                    ' enabled.
                    HandleBulkProcessingNotificationMessage(message)

                ElseIf TypeOf (message) Is GalveZa.Core.Definitions.Communication.Messages.RawTextMessage Then
                    ' Raw Message
                    ' only push them into the db, there is no need for further processing
                    Dim lMessage As DB_RawTextMessage = New DB_RawTextMessage(CType(message, GalveZa.Core.Definitions.Communication.Messages.RawTextMessage).MessageString, message.MessageTime, SessionInfo.CurrentSessionID, CType(message, GalveZa.Core.Definitions.Communication.Messages.RawTextMessage).SocketId)
                    ' Raw text is queued for a database insert only outside recovery mode. It is
                    ' tagged with the current session id and source socket id, and no other state
                    ' changes.
                    If Not lMessage Is Nothing And Not myRecoveryMode Then
                        myDatabaseSharedMem.AddInsertMessageToQueue(lMessage)
                    End If

                End If
            Catch ex As Exception
                ' The error is logged and the message is dropped. The caller's loop continues with
                ' the next message.
                logger.Error(ex, "{CC3D72D2-00BE-43A7-8ECF-0160E1AB43F9}", "Error handling input T&S message")
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Process a single UI update message
    ''' </summary>
    ''' <param name="aMessage"></param>
    ''' <remarks></remarks>
    Private Sub HandleDataThreadUIMessage(aMessage As Definitions.UIUpdate.Implementations.Messages.BaseUIUpdateMessage)
        'Ignore 
    End Sub


    ''' <summary>
    ''' Read all remaining items from the shared mem and insert them into the database
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub EmptySharedMem(sender As Object, e As DoWorkEventArgs, aDatabaseInformation As DatabaseInformation)
        ' The worker stays Nothing when no sender is given, and Nothing is then passed on to the
        ' mass reader.
        Dim worker As BackgroundWorker
        If Not sender Is Nothing Then
            worker = DirectCast(sender, BackgroundWorker)
        End If

        Dim lMessages As List(Of BaseTimingMessage)
        ' Everything still queued is read in one call, the same source the main loop drains.
        lMessages = myCommunicationSharedMem.GetMessagesFromQueue()
        If Not lMessages Is Nothing Then
            ' Unlike the public two-argument overload, this call passes the given database
            ' information and True.
            MassReadListOfMessages(lMessages, worker, aDatabaseInformation, True)
        End If

    End Sub


    ''' <summary>
    ''' Convenience overload that passes Nothing for the database information and False for the last
    ''' flag. Callers needing those arguments use the four-argument form.
    ''' </summary>
    Public Sub MassReadListOfMessages(aListOfMessages As List(Of BaseTimingMessage), aWorker As BackgroundWorker)
        MassReadListOfMessages(aListOfMessages, aWorker, Nothing, False)
    End Sub

End Class
