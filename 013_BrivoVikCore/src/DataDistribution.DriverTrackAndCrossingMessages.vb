' Feeds incoming driver, track, timing-crossing, pit, result, race-control, weather, sector-status
' and GPS messages into the shared scoreboard, then passes what it returns to the database queue
' and the UI. Most handlers change myDataScoreboard or SessionInfo inside SyncLock myLockObject,
' collect any database messages there, and queue them on myDatabaseSharedMem after the lock is
' released. While myRecoveryMode is set, nothing is queued for the database and some per-car
' pending messages are cleared instead. UI messages go through SendUIUpdateMessage, and some
' senders first check BLOCK_UI_UPDATE_MESSAGES. The first track message installs the track
' definition, and later ones replace it only when one of three change checks reports a difference.
Imports System.Drawing
Imports System.Xml.Serialization
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Enums
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports GalveZa.Core.Definitions.Communication.Messages.Deliveries
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Events
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Database
Imports BrivoVik.Core.Definitions.Enums
Imports BeldeVel.Core.NETStandard

'Part of the class, separated for easier code readability and handling

Partial Public Class DataDistribution
    Implements IUIUpdateControl


#Region "Vars"


    'The class used for delivery messages to the UI

    'This variable can be used to stop the data distribution from sending ui messages

#End Region


    ''' <summary>
    ''' The scoreboard returns a set of eDataScoreboardModificationNotices bits. Each If below ANDs
    ''' the status with one or more flags, and any nonzero result counts as True. For example, a
    ''' status holding only DB_INSERT_REQUIRED queues the driver insert but takes the Else branch
    ''' for the UI message.
    ''' </summary>
    Public Sub HandleDriverMessage(message As DriverMessage)
        ' Holds the notice bits returned by the scoreboard; only the AND tests below read it.
        Dim lDConnectStatus As Integer

        ' Read only after the DB_UPDATE_REQUIRED bit is set, and even then checked for Nothing, so
        ' the scoreboard call below is the only place it can be set.
        Dim lDBUpdateMessage As DB_GeneralUpdateMessage

        SyncLock myLockObject
            ' The current session ID and statistics settings go in with the message, so the
            ' scoreboard can judge the change against the running session.
            lDConnectStatus = myDataScoreboard.HandleDriverMessage(message, SessionInfo.CurrentSessionID, lDBUpdateMessage, StatsSettingsContainer)
        End SyncLock

        'Bit 1+2 buy meaning a database insert message
        If lDConnectStatus And (eDataScoreboardModificationNotices.MODIFICATION_AND_DB_INSERT_REQUIRED Or eDataScoreboardModificationNotices.DB_INSERT_REQUIRED) Then

            ' The driver row is built from the message fields, and the session ID is stored as
            ' text.
            Dim lDBMethodCall = New DB_DriverMessage(message.FirstName, message.LastName, message.CarID, message.LastName, SessionInfo.CurrentSessionID.ToString, message.DriverCategorisation)

            ' Database writes are suppressed in recovery mode, here and in every other handler
            ' that queues.
            If lDBMethodCall IsNot Nothing And myRecoveryMode = False Then
                myDatabaseSharedMem.AddInsertMessageToQueue(lDBMethodCall)
            End If

            'Bit 1 buy meaning a UI update
            If lDConnectStatus And eDataScoreboardModificationNotices.MODIFICATION_AND_DB_INSERT_REQUIRED Then
                ' The line style for the driver's trace is read from the scoreboard, not from the
                ' message.
                Dim lColor As Color
                Dim lDashStyle As eDashStyle
                Dim lWidth As Integer

                ' The scoreboard is shared with the other handlers, so these three lookups are
                ' made under the same lock.
                SyncLock myLockObject
                    ' All three lookups use last name plus car ID as the key.
                    lColor = myDataScoreboard.GetDriverColorByLastName(message.LastName, message.CarID)
                    lDashStyle = myDataScoreboard.GetDriverLineStyleByLastName(message.LastName, message.CarID)
                    lWidth = myDataScoreboard.GetDriverLineWidthByLastName(message.LastName, message.CarID)
                End SyncLock

                ' Sent when the modification bit is set, carrying the scoreboard's color, dash
                ' style, width and the message's report name.
                SendUIUpdateMessage(New DriverOptionsUIUpdateMessage(DATA_DISTRIBUTION_UI_ID, message.CarID, message.LastName, lDashStyle, lWidth, lColor, message.ReportName))
            Else
                ' Sent when only the insert bit is set, with fixed values: eDashStyle.Unknown2,
                ' width 2 and Color.Empty.
                SendUIUpdateMessage(New DriverOptionsUIUpdateMessage(DATA_DISTRIBUTION_UI_ID, message.CarID, message.LastName, eDashStyle.Unknown2, 2, Color.Empty, "%^&*&^%"))
            End If
        End If

        'Bit 4 means a DBUpdateMessage exists and should be sent to the db
        If lDConnectStatus And eDataScoreboardModificationNotices.DB_UPDATE_REQUIRED Then
            ' The update message is separate from the insert above and goes to the update queue,
            ' not the insert queue.
            If myRecoveryMode = False AndAlso lDBUpdateMessage IsNot Nothing Then
                myDatabaseSharedMem.AddUpdateMessageToQueue(lDBUpdateMessage)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Changes only the scoreboard; this handler sends nothing to the database or the UI.
    ''' </summary>
    Private Sub HandleDriverUpdateMessage(message As DriverUpdateMessage)
        SyncLock myLockObject
            myDataScoreboard.HandleDriverUpdateMessage(message, SessionInfo.CurrentSessionID, StatsSettingsContainer)
        End SyncLock
    End Sub


    ''' <summary>
    ''' On the first message, the new definition is installed through UpdateCurrentTrackInformation,
    ''' which takes myLockObject again. This is allowed because SyncLock is re-entrant on the same
    ''' thread. Later messages are compared by name, sector layout, speed traps and loops. If
    ''' nothing differs, Exit Sub leaves the lock and nothing is queued. Otherwise the existing
    ''' definition is updated in place and the whole set of track rows is rebuilt.
    ''' </summary>
    Public Sub HandleAdvTrackInfoMessage(message As AdvTrackInformationMessage)
        ' Stays Nothing on the early exit, which the check after the lock relies on.
        Dim lDBMessages As List(Of DB_AbstractInsertionMessage) = Nothing

        SyncLock myLockObject
            ' The incoming definition is built before comparing, so the change checks work on two
            ' whole TrackDefinition objects.
            Dim lNewTrackInfo = message.CreateTrackInfo
            If myTrackInformation Is Nothing = True Then
                UpdateCurrentTrackInformation(lNewTrackInfo)
            Else
                Dim lNameChanged = myTrackInformation.TrackName <> message.TrackName
                Dim lSectorLayoutChanged = OnTrackSectorsChanged(myTrackInformation, lNewTrackInfo)
                Dim lSpeedTrapsChanged = OnSpeedTrapsChanged(myTrackInformation, lNewTrackInfo)
                Dim lLoopsChanged = OnTrackLoopsChanged(myTrackInformation, lNewTrackInfo)

                If lNameChanged = True OrElse lSectorLayoutChanged = True OrElse lSpeedTrapsChanged = True OrElse lLoopsChanged = True Then
                    myTrackInformation.UpdateTrackDefinition(lNewTrackInfo.ListOfOnTrackSectors, lNewTrackInfo.ListOfPitSectors, lNewTrackInfo.ListOfSpeedSectors, lNewTrackInfo.ListOfSpeedTraps, lNewTrackInfo.ListOfNonTrackSectors, lNewTrackInfo.OnTrackLoops, lNewTrackInfo.TrackName, message.IsOverridden)
                    ' Speed traps are pushed to every car on each accepted change. The heavier
                    ' per-car track refresh runs only when the sector layout changed.
                    myDataScoreboard.UpdateSpeedTrapsForAllCars(lNewTrackInfo.ListOfSpeedTraps)
                    If lSectorLayoutChanged = True Then myDataScoreboard.UpdateTrackInfoForAllCars(SessionInfo.CurrentSessionID, StatsSettingsContainer)
                Else
                    Exit Sub
                End If
            End If

            ' The full track is rewritten each time: one track row, one session row, then one row
            ' per sector and loop.
            lDBMessages = New List(Of DB_AbstractInsertionMessage)
            lDBMessages.Add(New DB_TrackMessage(myTrackInformation.TrackName, myTrackInformation.TrackName, myTrackInformation.TrackLength, myTrackInformation.GetPitStartFinishTimeStrip, myTrackInformation.NumberOfCorners))
            lDBMessages.Add(New DB_SessionMessage(myEventID, SessionInfo.CurrentSessionID, SessionInfo.SessionName, SessionInfo.CurrentSessionType, SessionInfo.CurrentSessionProtocol, myTrackInformation.TrackName, SessionInfo.UserAppliedSessionName, SessionInfo.CurrentSessionDescription, SessionInfo.SessionStartTime, SessionInfo.UTCOffset, SessionInfo.SessionTimeOfDayMode))

            ' The integer after SectorIndex tells the lists apart: 0 on-track, 1 pit, 2 speed
            ' sectors, 3 non-track, 4 speed traps.
            For Each lOn As SectorInfo In myTrackInformation.ListOfOnTrackSectors
                lDBMessages.Add(New DB_TrackSectorMessage(myTrackInformation.TrackName, lOn.SectorName, lOn.SectorLength, 0, lOn.StartTimeLine, lOn.EndTimeLine, lOn.SectorIndex, 0, lOn.BlockBestOnInLap, lOn.BlockBestOnOutLap))
            Next

            For Each lOn As SectorInfo In myTrackInformation.ListOfPitSectors
                lDBMessages.Add(New DB_TrackSectorMessage(myTrackInformation.TrackName, lOn.SectorName, lOn.SectorLength, 0, lOn.StartTimeLine, lOn.EndTimeLine, lOn.SectorIndex, 1, lOn.BlockBestOnInLap, lOn.BlockBestOnOutLap))
            Next

            For Each lOn As SectorInfo In myTrackInformation.ListOfSpeedSectors
                lDBMessages.Add(New DB_TrackSectorMessage(myTrackInformation.TrackName, lOn.SectorName, lOn.SectorLength, 0, lOn.StartTimeLine, lOn.EndTimeLine, lOn.SectorIndex, 2, lOn.BlockBestOnInLap, lOn.BlockBestOnOutLap))
            Next

            For Each lOn As SpeedTrapInfo In myTrackInformation.ListOfSpeedTraps
                ' Speed traps have no length or timelines, so zero, empty strings and False fill
                ' those fields.
                lDBMessages.Add(New DB_TrackSectorMessage(myTrackInformation.TrackName, lOn.SpeedTrapName, 0, 0, "", "", lOn.SpeedTrapIndex, 4, False, False))
            Next

            For Each lOn As SectorInfo In myTrackInformation.ListOfNonTrackSectors
                lDBMessages.Add(New DB_TrackSectorMessage(myTrackInformation.TrackName, lOn.SectorName, lOn.SectorLength, 0, lOn.StartTimeLine, lOn.EndTimeLine, lOn.SectorIndex, 3, lOn.BlockBestOnInLap, lOn.BlockBestOnOutLap))
            Next


            ' Loops use their own message type and carry a start offset and type instead of
            ' timelines.
            For Each lOn As LoopInfo In myTrackInformation.OnTrackLoops
                lDBMessages.Add(New DB_TrackLoopMessage(myTrackInformation.TrackName, lOn.Name, lOn.LoopStartOffset, lOn.LoopIndex, lOn.LoopType))
            Next
        End SyncLock

        ' The whole list is queued in one call, outside the lock.
        If lDBMessages IsNot Nothing And myRecoveryMode = False Then
            myDatabaseSharedMem.AddListOfInsertMessagesToQueue(lDBMessages)
        End If
    End Sub


    ''' <summary>
    ''' Compares lengths first, so the index loops below never go past the end of either list.
    ''' On-track sectors are compared by name only; non-track sectors by name and both timelines.
    ''' Pit and speed-sector lists are not compared here. Example: 3 existing on-track sectors
    ''' against 4 incoming returns True at once.
    ''' </summary>
    Private Function OnTrackSectorsChanged(existing As TrackDefinition, incoming As TrackDefinition) As Boolean
        If existing.ListOfOnTrackSectors.Count <> incoming.ListOfOnTrackSectors.Count Then Return True

        If existing.ListOfNonTrackSectors.Count <> incoming.ListOfNonTrackSectors.Count Then Return True

        For lIndex = 0 To existing.ListOfOnTrackSectors.Count - 1
            If existing.ListOfOnTrackSectors(lIndex).SectorName <> incoming.ListOfOnTrackSectors(lIndex).SectorName Then Return True
        Next

        For lIndex = 0 To existing.ListOfNonTrackSectors.Count - 1
            If existing.ListOfNonTrackSectors(lIndex).SectorName <> incoming.ListOfNonTrackSectors(lIndex).SectorName Then Return True
            If existing.ListOfNonTrackSectors(lIndex).StartTimeLine <> incoming.ListOfNonTrackSectors(lIndex).StartTimeLine Then Return True
            If existing.ListOfNonTrackSectors(lIndex).EndTimeLine <> incoming.ListOfNonTrackSectors(lIndex).EndTimeLine Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Compares by position, so the same traps in a different order count as a change.
    ''' </summary>
    Private Function OnSpeedTrapsChanged(existing As TrackDefinition, incoming As TrackDefinition) As Boolean
        If existing.ListOfSpeedTraps.Count <> incoming.ListOfSpeedTraps.Count Then Return True

        For lIndex = 0 To existing.ListOfSpeedTraps.Count - 1
            If existing.ListOfSpeedTraps(lIndex).SpeedTrapName <> incoming.ListOfSpeedTraps(lIndex).SpeedTrapName Then Return True
            If existing.ListOfSpeedTraps(lIndex).SpeedTrapIndex <> incoming.ListOfSpeedTraps(lIndex).SpeedTrapIndex Then Return True
        Next
        Return False

    End Function

    ''' <summary>
    ''' Compares each loop by position on name, index, type and start offset; a count difference
    ''' returns True before any indexing.
    ''' </summary>
    Private Function OnTrackLoopsChanged(existing As TrackDefinition, incoming As TrackDefinition) As Boolean
        If existing.OnTrackLoops.Count <> incoming.OnTrackLoops.Count Then Return True

        For lIndex = 0 To existing.OnTrackLoops.Count - 1
            If existing.OnTrackLoops(lIndex).Name <> incoming.OnTrackLoops(lIndex).Name Then Return True
            If existing.OnTrackLoops(lIndex).LoopIndex <> incoming.OnTrackLoops(lIndex).LoopIndex Then Return True
            If existing.OnTrackLoops(lIndex).LoopType <> incoming.OnTrackLoops(lIndex).LoopType Then Return True
            If existing.OnTrackLoops(lIndex).LoopStartOffset <> incoming.OnTrackLoops(lIndex).LoopStartOffset Then Return True
        Next
        Return False

    End Function

    ''' <summary>
    ''' Sets both this class's field and the UI manager's copy. The track UI message, addressed to
    ''' "All" and carrying the on-track sector count, is sent only when the scoreboard reports that
    ''' initialisation succeeded.
    ''' </summary>
    Private Sub UpdateCurrentTrackInformation(aTrackInformation As TrackDefinition)
        SyncLock myLockObject
            myTrackInformation = aTrackInformation
            myUIUpdateManager.TrackInformation = aTrackInformation

            If myDataScoreboard.InitialiseTrackInfo(myTrackInformation, SessionInfo.CurrentSessionID, StatsSettingsContainer) = True Then
                Dim lMessage As New TrackUIUpdateMessage("All", myTrackInformation.ListOfOnTrackSectors.Count, myTrackInformation)
                SendUIUpdateMessage(lMessage)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Marks that a car was seen on track, then lets the scoreboard process the crossing. Messages
    ''' from the scoreboard's return value and from every car's pending list are combined. In
    ''' recovery mode the per-car pending messages are cleared, not collected, so none are left
    ''' waiting to be queued later. Outside recovery mode, the car's lap summary is also forwarded
    ''' to the communication server.
    ''' </summary>
    Public Sub HandleBasicTimeCrossingMessage(message As BasicTimeCrossingMessage)
        Dim lDBMessages As New List(Of DB_AbstractInsertionMessage)
        Dim lNewLapCarDataItem As CarDataItem = Nothing
        ' The scoreboard returns an array, which may be Nothing, so it is copied into the list
        ' only when present.
        Dim lTempMessages() As DB_AbstractInsertionMessage

        SyncLock myLockObject
            SessionInfo.CarOnTrackMessageReceived()

            ' A crossing with Unknown track status falls back to the status the session currently
            ' holds.
            Dim lStatus = If(message.TrackStatus = eTrackStatus.Unknown, SessionInfo.GetTrackStatus, message.TrackStatus)

            ' lNewLapCarDataItem and _dbMessagesForSending are passed in along with the recovery
            ' flag.
            lTempMessages = myDataScoreboard.HandleBasicTimeCrossingMessage(message, SessionInfo.CurrentSessionID, lStatus, lNewLapCarDataItem, StatsSettingsContainer, myRecoveryMode, _dbMessagesForSending)
            If lTempMessages IsNot Nothing Then lDBMessages.AddRange(lTempMessages)

            If myRecoveryMode Then
                myDataScoreboard.ClearAllDataBaseTimingMessagesFromAllCars()
            Else
                Dim lAllCarDataBaseMessages = myDataScoreboard.GetAllDataBaseTimingMessagesFromAllCars(myRecoveryMode)
                If lAllCarDataBaseMessages IsNot Nothing Then lDBMessages.AddRange(lAllCarDataBaseMessages)
            End If

            ' Needs a server and a known car; an unknown car ID sends nothing.
            If myRecoveryMode = False AndAlso myCommunicationServer IsNot Nothing Then
                Dim lItem = myDataScoreboard.GetCarDataItemByID(message.CarID)
                If lItem IsNot Nothing Then
                    myCommunicationServer.HandleBaseTimingMessage(New LaptimeResultsUpdateMessage(message.CarID, lItem.NumberOfLapsCompleted, lItem.LastLap, lItem.BestLap, lItem.BestLapIn, lItem.ElapsedTime))
                End If
            End If
        End SyncLock

        ' Each message is queued on its own, outside the lock.
        If lDBMessages IsNot Nothing And myRecoveryMode = False Then
            For i = 0 To lDBMessages.Count - 1
                myDatabaseSharedMem.AddInsertMessageToQueue(lDBMessages(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same status fallback as the basic crossing. UI updates are allowed by passing the negated
    ''' block flag, and the scoreboard receives the options settings as well as the statistics
    ''' settings.
    ''' </summary>
    Private Sub HandleAdvSectorTimeLineCrossing(message As AdvSectorTimeLineCrossing)
        Dim lDBMessages As List(Of DB_AbstractInsertionMessage)
        Dim lNewLapCarDataItem As CarDataItem = Nothing

        ' The car-on-track mark is made before the lock is taken.
        SessionInfo.CarOnTrackMessageReceived()

        SyncLock myLockObject
            Dim lStatus = If(message.TrackStatus = eTrackStatus.Unknown, SessionInfo.GetTrackStatus, message.TrackStatus)

            lDBMessages = myDataScoreboard.HandleAdvTimeCrossingMessage(message, lStatus, lNewLapCarDataItem, Not BLOCK_UI_UPDATE_MESSAGES,
                                                                        myRecoveryMode, OptionsSettingsContainer, StatsSettingsContainer)


        End SyncLock

        ' Directly returned messages are queued one at a time, outside the lock, only when not in
        ' recovery mode.
        If lDBMessages IsNot Nothing And myRecoveryMode = False Then
            For i = 0 To lDBMessages.Count - 1
                myDatabaseSharedMem.AddInsertMessageToQueue(lDBMessages(i))
            Next
        End If

        ' Per-car messages built during the crossing are submitted after the directly returned
        ' ones; in recovery mode the call clears them, as the basic crossing does.
        SubmitAllDBMessagesFromAllCars()
    End Sub

    ''' <summary>
    ''' The scoreboard turns a pit entry into a stint row, given the whole session info.
    ''' </summary>
    Public Sub HandlePitInMessage(message As PitInMessage)
        Dim lDBMessage As DB_StintMessage = Nothing

        SyncLock myLockObject
            lDBMessage = myDataScoreboard.HandlePitInMessage(message, SessionInfo)
        End SyncLock

        If lDBMessage IsNot Nothing And myRecoveryMode = False Then
            myDatabaseSharedMem.AddInsertMessageToQueue(lDBMessage)
        End If
    End Sub

    ''' <summary>
    ''' A pit exit becomes a pit stop row, given the current track status.
    ''' </summary>
    Public Sub HandlePitOutMessage(message As PitOutMessage)
        Dim lDBMessage As DB_PitStopMessage

        SyncLock myLockObject
            lDBMessage = myDataScoreboard.HandlePitOutMessage(message, SessionInfo.CurrentSessionID, SessionInfo, SessionInfo.GetTrackStatus, StatsSettingsContainer)
        End SyncLock


        If lDBMessage IsNot Nothing And myRecoveryMode = False Then
            myDatabaseSharedMem.AddInsertMessageToQueue(lDBMessage)
        End If
    End Sub


    ''' <summary>
    ''' The second argument is always False from this caller, and UI updates follow the block flag.
    ''' </summary>
    Private Sub HandleSafetyCarMessage(message As SafetyCarMessage)
        SyncLock myLockObject
            myDataScoreboard.HandleSafetyCarMessage(message, False, StatsSettingsContainer, Not BLOCK_UI_UPDATE_MESSAGES, OptionsSettingsContainer)

        End SyncLock
    End Sub

    ''' <summary>
    ''' Race and practice results go to different scoreboard updates, and only the practice one
    ''' receives the recovery flag. An exception is logged and swallowed, the lock is still
    ''' released, and pending per-car messages are still submitted.
    ''' </summary>
    Private Sub HandleSessionResultsUpdateMessage(message As SessionResultsUpdateMessage)
        Dim lIsRaceResultMessage As Boolean = message.IsRaceResultMessage
        SyncLock myLockObject
            Try
                If lIsRaceResultMessage Then
                    myDataScoreboard.UpdateRaceResult(message.CarID, message.LapNumber, message.ResultTime)
                Else
                    myDataScoreboard.UpdatePracticeResult(message.CarID, message.LapNumber, message.ResultTime, message.ElapsedTime, myRecoveryMode)
                End If
            Catch ex As Exception
                logger.Error(ex, "{1B5BF44A-50D9-42DB-8817-7D9857E7818A}", "Error handling sessions results update message")
            End Try
        End SyncLock
        ' Unlike the sector-crossing handler, the submission is skipped entirely in recovery mode.
        If myRecoveryMode = False Then
            SubmitAllDBMessagesFromAllCars()
        End If
    End Sub

    ''' <summary>
    ''' Same pattern: the scoreboard update is made under the lock, then pending per-car messages
    ''' are submitted when not in recovery mode.
    ''' </summary>
    Private Sub HandleLaptimeResultUpdate(message As LaptimeResultsUpdateMessage)
        SyncLock myLockObject
            myDataScoreboard.UpdateLaptimeResult(message, myRecoveryMode)
        End SyncLock

        If myRecoveryMode = False Then
            SubmitAllDBMessagesFromAllCars()
        End If
    End Sub

    ''' <summary>
    ''' Sector results follow the lap-result pattern, but no recovery flag is passed to the
    ''' scoreboard.
    ''' </summary>
    Private Sub HandleSectorTimeResultUpdate(message As SectorTimeResultsUpdateMessage)
        SyncLock myLockObject
            myDataScoreboard.UpdateSectorTimeResult(message)
        End SyncLock

        If myRecoveryMode = False Then
            SubmitAllDBMessagesFromAllCars()
        End If
    End Sub

    ''' <summary>
    ''' No database submission follows this update.
    ''' </summary>
    Private Sub HandleSpeedTrapResultUpdate(message As TopSpeedResultsUpdateMessage)
        SyncLock myLockObject
            myDataScoreboard.UpdateSpeedTrapResult(message)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The scoreboard may return Nothing or an array of rows, queued one by one when not in
    ''' recovery mode.
    ''' </summary>
    Private Sub HandleSpeedTrapCrossingMessage(message As SpeedTrapCrossingMessage)
        Dim lDBMessages() As DB_AbstractInsertionMessage

        SyncLock myLockObject
            lDBMessages = myDataScoreboard.HandleSpeedTrapCrossing(message, OptionsSettingsContainer)
        End SyncLock

        If lDBMessages IsNot Nothing And myRecoveryMode = False Then
            For lIndex = 0 To lDBMessages.Count - 1
                myDatabaseSharedMem.AddInsertMessageToQueue(lDBMessages(lIndex))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Uses the message's receive time when valid, otherwise the session's corrected time, for the
    ''' UI message only. The database row takes the message's own receive time and day time, keyed
    ''' by the current session ID.
    ''' </summary>
    Public Sub HandleGeneralRaceControlMessage(message As GeneralRaceControlMessage)
        Dim lSessionTime As Double
        Dim lDayTime As Double

        If message.MessageReceivedTime.IsValid = True Then
            lSessionTime = message.MessageReceivedTime
        Else
            lSessionTime = SessionInfo.GetCorrectedSessionTime
        End If

        lDayTime = message.DayTime

        ' The UI message depends on the block flag; the database row does not.
        If BLOCK_UI_UPDATE_MESSAGES = False Then
            Dim lMessage As New RaceControlUIUpdateMessage(lSessionTime, message.MessageString, lDayTime)
            SendUIUpdateMessage(lMessage)
        End If

        If myRecoveryMode = False Then
            myDatabaseSharedMem.AddInsertMessageToQueue(New DB_RaceControlMessage(CurrentSessionID.ToString, message.MessageReceivedTime, message.DayTime, message.MessageString))
        End If
    End Sub

    ''' <summary>
    ''' Passed straight to the UI with Guid.Empty and the external station group as source. This
    ''' handler takes no lock, writes nothing to the database and ignores the block flag.
    ''' </summary>
    Public Sub HandleWeatherTSMessage(message As WeatherTSMessage)
        Dim lMessage As New WeatherUIUpdateMessage(Guid.Empty, eMeteoricConditionsMeasurementSource.ExternalStationGroup, message.SessionTime, message.TimeOfDay,
                                                   message.WindSpeed, message.WindDirection, message.AirTemperature, message.AirPressure, message.Humidity,
                                                   message.TrackTemperature, message.TrackLineTemperatures, message.Location, message.ShowInWeatherDisplay)
        SendUIUpdateMessage(lMessage)
    End Sub

    ''' <summary>
    ''' Session state is updated first, then a ZoneOnly track-status UI message for the named zone
    ''' is sent, still inside the lock.
    ''' </summary>
    Public Sub HandleTrackSectorStatusMessage(message As TrackSectorStatusMessage)
        SyncLock myLockObject
            SessionInfo.HandleTrackSectorStatusMessage(message, myRecoveryMode)

            Dim lMessage As New TrackStatusUIUpdateMessage(eTrackStatus.ZoneOnly, message.ZoneName, message.ZoneStatus, message.SessionTime)
            SendUIUpdateMessage(lMessage)
        End SyncLock
    End Sub

    Public Sub HandleClearPitStopFlagMessage(aMessage As ClearPitStopFlagMessage)
        SyncLock myLockObject
            myDataScoreboard.HandleClearPitStopFlagMessage(aMessage)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The scoreboard stores the point and the UI gets a copy with the same fields; both happen
    ''' under one lock so they stay in order with other handlers.
    ''' </summary>
    Private Sub HandleCarGpsPointMessage(aMessage As CarGpsPointMessage)
        SyncLock myLockObject
            myDataScoreboard.HandleCarGpsPointMessage(aMessage)
            SendUIUpdateMessage(New GpsUIUpdateMessage(aMessage.CarID, aMessage.Latitude, aMessage.Longitude, aMessage.GPSType,
                                                       aMessage.IsSafetyCar, aMessage.ReceiveTime, aMessage.Speed, aMessage.Validity, aMessage.OtherData))
        End SyncLock
    End Sub

    ''' <summary>
    ''' A missing message or point list returns at once. Null points are left out of the UI list,
    ''' but the whole message, nulls included, is passed to the scoreboard. Points carry no time of
    ''' their own; the bulk UI message uses the single ReceiveTime.
    ''' </summary>
    Private Sub HandleBulkCarGpsPointMessage(aMessage As BulkCarGpsPointMessage)
        If aMessage Is Nothing OrElse aMessage.GpsPoints Is Nothing Then Return

        SyncLock myLockObject
            Dim GpsPoints As New List(Of UIGpsPoint)

            For Each point In aMessage.GpsPoints
                If point Is Nothing Then Continue For

                Dim gpsPoint As New UIGpsPoint(point.CarID, point.Latitude, point.Longitude,
                                               point.Speed, point.GPSType, point.IsSafetyCar, point.Validity, point.OtherData)

                GpsPoints.Add(gpsPoint)
            Next

            myDataScoreboard.HandleBulkCarGpsPointMessage(aMessage)

            SendUIUpdateMessage(New BulkGpsUIUpdateMessage(aMessage.ReceiveTime, GpsPoints))
        End SyncLock
    End Sub


End Class
