' Keeps one DataDistribution instance in step with session changes and sits between the options
' UI, the SessionInformation object, the scoreboard and the database and communication queues.
' Session info messages go first to SessionInfo, whose return value decides whether the scoreboard
' is reset, told the new session ID, track and race mode, and whether queued car database messages
' are flushed. Scoreboard and category changes are made while holding myLockObject, while project
' item events and UI broadcasts happen after it is released. Forced flags are queued as heartbeat
' messages to the communication shared memory, and UI messages received through IUIUpdateControl
' are dispatched by type to the scoreboard.
Imports System.Drawing
Imports System.Threading
Imports Microsoft.EntityFrameworkCore
Imports BeldeVel.PDFReports.Model
Imports BrivoVik.DAL
Imports BrivoVik.DAL.Entities
Imports BrivoVik.DAL.Helpers
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.CommunicationProtocolInterface
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.BrivoVikCoreGlobals
Imports BrivoVik.Core.CS
Imports System.Linq



Partial Public Class DataDistribution
    Implements IUIUpdateControl

#Region "Member Variables"


#Region "Events"
    Public Event AutoReportCreatedSuccessfully As EventHandler
    Public Event AutoReportCreationFailed As EventHandler

#End Region


#End Region


    ''' <summary>
    ''' Copies each option into RaceProjSettingsContainer, with a few renamed on the way:
    ''' aNumberOfLapsInRace goes to NumberOfLapsInSession, aFixedStintTime to MaxStintLengthTime and
    ''' aPredictedStrategyType to StintLengthLimit. These field writes happen before the lock is
    ''' taken.
    ''' </summary>
    Public Sub UpdateRaceFinishCalculationParametersFromOptions(aPitStopLengthMode As ePitStopLengthMode, aFixedPitStopTime As Double, aFixedStintTime As Double, aRaceLengthMode As eRaceLengthMode, aSessionLength As Double, anExtraTime As Double, aNumberOfLapsInRace As Integer, aMinimumNumberOfPitStopsEnabled As Boolean, aMinimumNumberOfPitStops As Integer, aDisableCalculations As Boolean, aPredictedStrategyType As eStintLengthLimit, aRaceFinishMode As eRaceFinishMode, aRaceFinishTimeOfDay As String, aUseTimeOfDayForTimedSession As Boolean, anExtraLapAfterTimeCertain As Boolean)
        RaceProjSettingsContainer.PitStopLengthMode = aPitStopLengthMode
        RaceProjSettingsContainer.ManuallyEnteredPitStopTime = aFixedPitStopTime
        RaceProjSettingsContainer.MaxStintLengthTime = aFixedStintTime
        RaceProjSettingsContainer.RaceLengthMode = aRaceLengthMode
        RaceProjSettingsContainer.RaceFinishTimeOfDay = aRaceFinishTimeOfDay
        RaceProjSettingsContainer.UseTimeOfDayForTimedSession = aUseTimeOfDayForTimedSession
        RaceProjSettingsContainer.ExtraLapAfterTimeCertain = anExtraLapAfterTimeCertain
        RaceProjSettingsContainer.SessionLength = aSessionLength
        RaceProjSettingsContainer.ExtraTime = anExtraTime
        RaceProjSettingsContainer.NumberOfLapsInSession = aNumberOfLapsInRace
        RaceProjSettingsContainer.MinimumNumberOfPitStops = aMinimumNumberOfPitStops
        RaceProjSettingsContainer.MinimumNumberOfPitStopsEnforced = aMinimumNumberOfPitStopsEnabled
        RaceProjSettingsContainer.DisableCalculations = aDisableCalculations
        RaceProjSettingsContainer.StintLengthLimit = aPredictedStrategyType
        RaceProjSettingsContainer.RaceFinishMode = aRaceFinishMode


        ' The scoreboard is handed the result of Clone() rather than the live container, and only
        ' inside myLockObject, the lock that guards every scoreboard call in this file.
        SyncLock myLockObject
            myDataScoreboard.UpdateRaceProjectionSettingsContainer(RaceProjSettingsContainer.Clone())
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only GTWCEPitStopRules is taken into this instance's own container, while the scoreboard
    ''' receives the whole incoming container.
    ''' </summary>
    Public Sub HandleUpdateDrivingTimeCalculationSettings(aDrivingTimeCalculationSettingsContainer As DrivingTimeCalculationSettingsContainer)
        Me.DrivingTimeCalculationSettingsContainer.GTWCEPitStopRules = aDrivingTimeCalculationSettingsContainer.GTWCEPitStopRules

        SyncLock myLockObject
            myDataScoreboard.UpdateDrivingTimeCalculationSettingsContainer(aDrivingTimeCalculationSettingsContainer)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Updates five option fields one by one on the existing container, all while holding
    ''' myLockObject.
    ''' </summary>
    Public Sub HandleUpdateOptionsSettingsContainer(anOptionsSettingsContainer As OptionsSettingsContainer)
        'Don't set the OptionsSettingsContainer to anOptionsSettingsContainer - that can't be done since the intrinsic object of OptionsSettingsContainer isn't known by this running thread

        SyncLock myLockObject
            Me.OptionsSettingsContainer.SpeedUnits = anOptionsSettingsContainer.SpeedUnits
            Me.OptionsSettingsContainer.ProjectedLapTimeCalculationMode = anOptionsSettingsContainer.ProjectedLapTimeCalculationMode
            Me.OptionsSettingsContainer.ForceCarsOnTrackAtSectors = anOptionsSettingsContainer.ForceCarsOnTrackAtSectors
            Me.OptionsSettingsContainer.CarMakesOrTeamsColours = anOptionsSettingsContainer.CarMakesOrTeamsColours
            Me.OptionsSettingsContainer.DefaultColouringMode = anOptionsSettingsContainer.DefaultColouringMode
        End SyncLock
    End Sub


    Public Sub HandleSessionInfoMessage(message As SessionInfoMessage, aTrackName As String, anEventID As Guid, anEventName As String, anIsRecoveryMode As Boolean)
        ' If SessionInfo returns NoAction, none of the branches inside the lock run and no project
        ' event is raised, but the session length and red time UI messages below are still sent
        ' and broadcast.
        Dim lReturn As SessionInformation.SessionMessageReturnEnum = SessionInformation.SessionMessageReturnEnum.NoAction 'This is the return value of the HandleSessionInfoMessage() Function

        SyncLock myLockObject

            ' The return value alone decides which branches below run. It is passed this method's
            ' own track, event and recovery parameters.
            lReturn = SessionInfo.HandleSessionInfoMessage(message, aTrackName, anEventID, anEventName, anIsRecoveryMode)

            ' The reset is called with False because SessionInfo has just handled this message and
            ' now holds the new session; resetting it would discard that. Any lock taken inside
            ' the reset is acquired on this same thread, and SyncLock is re-entrant.
            If lReturn = SessionInformation.SessionMessageReturnEnum.NewSession Then
                CarryOutReset_NoNewSession(False)

                'End of any existing session
                '###############################################################################################################################################################################################################################################

                'Update all caches that need to be updated as soon as a new message comes in (particularly Leaderboards so it clears the current display)
                myDataScoreboard.UpdateSessionID(SessionInfo.CurrentSessionID)
                ' The reset cleared the kept cars' sector lists; as after a reset on connect, they
                ' are given the track again.
                myDataScoreboard.UpdateTrackInfoForAllCars(SessionInfo.CurrentSessionID, StatsSettingsContainer)
                ' Race mode is set only after the session ID and track info, so it applies to the
                ' freshly reset scoreboard.
                myDataScoreboard.UpdateRaceMode(SessionInfo.IsRaceModeSelected, SessionInfo.IsWecQualiMode)

                'Submit all Database Timing Messages to datbase - flushes all existing values to database
                If Not myRecoveryMode Then
                    ' Skipped in recovery mode. SubmitAllDBMessagesFromAllCars also checks the
                    ' flag itself, so in recovery the messages would be fetched and dropped
                    ' anyway.
                    SubmitAllDBMessagesFromAllCars() 'This asks all cars to submit their existing databasemessages to the database shared mem object.
                End If


            End If
            ' A project update keeps the current scoreboard and only refreshes race mode and
            ' flushes database messages. There is no reset.
            If (lReturn = SessionInformation.SessionMessageReturnEnum.ProjectUpdateRequired) Then
                myDataScoreboard.UpdateRaceMode(SessionInfo.IsRaceModeSelected, SessionInfo.IsWecQualiMode)
                If Not myRecoveryMode Then
                    SubmitAllDBMessagesFromAllCars() 'This asks all cars to submit their existing databasemessages to the database shared mem object
                End If
            End If
            ' A session type change only refreshes race mode.
            If lReturn = SessionInformation.SessionMessageReturnEnum.SessionTypeUpdateRequired Then
                'Update all caches that need to be updated as soon as a new message comes in (particularly Leaderboards so it clears the current display)
                myDataScoreboard.UpdateRaceMode(SessionInfo.IsRaceModeSelected, SessionInfo.IsWecQualiMode)
            End If
        End SyncLock

        ' The project item events are raised after myLockObject has been released, so their
        ' handlers do not run while the scoreboard lock is held.
        If lReturn = SessionInformation.SessionMessageReturnEnum.ProjectUpdateRequired Then
            SessionInfo.RaiseUpdateCurrentSessionProjectItemEvent()
        ElseIf lReturn = SessionInformation.SessionMessageReturnEnum.NewSession Then
            SessionInfo.RaiseNewSessionProjectItemEvent()
        End If

        ' The length is divided by 3600 with VB's floating-point "/", so a SessionLength of 5400
        ' arrives as 1.5. Guid.Empty and DATA_DISTRIBUTION_UI_ID mark the message as sent by
        ' DataDistribution, which IsMessageFromDataDistribution tests.
        SendUIUpdateMessage(New TimingFeedDefinedSessionLengthUIUpdateMessage(Guid.Empty, DataDistribution.DATA_DISTRIBUTION_UI_ID, message.SessionLength / 3600, message.NumberOfLaps, message.RaceLengthMode, message.TimeCertainTimeOfDay))

        ' RedMaxSeconds is nullable, and the red time message is queued only when it holds a
        ' value.
        If message.RedMaxSeconds.HasValue Then
            myUIUpdateManager.EnqueueMessageToBothQueues(New SupercarsRedTimeUIUpdateMessage(Guid.Empty, DATA_DISTRIBUTION_UI_ID, message.RedMaxSeconds))
        End If

        ' Everything queued above is broadcast in one step at the end, after the lock has been
        ' released.
        BroadcastUIUpdateMessages()
    End Sub

    'Builds the SessionStatus text which is sent to the SessionTab for it to display
    Private Sub BuildSessionStatusString()


    End Sub

    ''' <summary>
    ''' Lighter than CarryOutReset_NoNewSession: it does not clear the IndyCar qualifying cache,
    ''' touch SessionInfo or set the communication initialization flag.
    ''' </summary>
    Public Sub HardReset()
        myTrackInformation = Nothing
        myDataScoreboard.HardScoreboardReset()
        SendUIUpdateMessage(New ResetUIUpdateMessage())
    End Sub

    ''' <summary>
    ''' Takes no lock of its own; both callers shown here already hold myLockObject. The parameter
    ''' is True only from CarryOutReset and False from the new-session path, where SessionInfo must
    ''' keep its state.
    ''' </summary>
    Public Sub CarryOutReset_NoNewSession(allowSessionInfoReset As Boolean)
        myTrackInformation = Nothing
        ' Cleared together with myTrackInformation so that no qualifying data carries into the
        ' next session.
        _indyCarQualifyingCache.Clear()

        'Reset the Scoreboard
        myDataScoreboard.HandleScoreboardReset(StatsSettingsContainer)

        'mySessionInfo reset
        If allowSessionInfoReset Then SessionInfo.HandleReset()

        'Send a Reset to the graphs
        SendUIUpdateMessage(New ResetUIUpdateMessage())

        'Stop the Scoreboard from processing new messages and start it again
        myCommunicationSharedMem.SetInitializationFlag()
    End Sub

    ''' <summary>
    ''' Public entry point to the locked full reset.
    ''' </summary>
    Public Sub CarryOutResetPublic()
        CarryOutReset()
    End Sub

    ''' <summary>
    ''' A full reset first clears the scoreboard and SessionInfo, then ends the session and starts a
    ''' new event identity. All of it happens under one lock, so no other locked caller sees a state
    ''' in between.
    ''' </summary>
    Private Sub CarryOutReset()
        SyncLock myLockObject
            CarryOutReset_NoNewSession(True)
            'End of any existing session
            '###############################################################################################################################################################################################################################################
            SessionInfo.EndSession()
            ' The event ID is replaced and the name emptied, so anything recorded afterwards no
            ' longer carries the previous event's identity.
            myEventID = Guid.NewGuid()
            myCurrentEventName = ""
        End SyncLock
    End Sub


    ''' <summary>
    ''' The order matters: SessionInfo must start the session before CurrentSessionID is read for
    ''' the scoreboard. No lock is taken here.
    ''' </summary>
    Public Sub StartNewSession(aCommunicationProtocolID As Guid, anEventID As Guid, anIsRecoveryMode As Boolean)

        SessionInfo.StartNewSession(aCommunicationProtocolID, anEventID, anIsRecoveryMode)

        myDataScoreboard.UpdateSessionID(SessionInfo.CurrentSessionID)

    End Sub
    ''' <summary>
    ''' Race mode comes from the session type alone, and the second UpdateRaceMode argument (passed
    ''' as IsWecQualiMode in HandleSessionInfoMessage) is always False on this path. The session ID
    ''' is then read back from SessionInfo after it has started the session.
    ''' </summary>
    Public Sub StartNewSession_Server(aCommunicationProtocolID As Guid, anEventID As Guid, anIsRecoveryMode As Boolean, aUserID As String, aSessionName As String, aSessionDescription As String, aSessionType As eSessionType)

        myDataScoreboard.UpdateRaceMode(aSessionType = Enums.eSessionType.RaceSession, False)

        SessionInfo.StartNewSession_Server(aCommunicationProtocolID, anEventID, anIsRecoveryMode, aUserID, aSessionName, aSessionDescription)

        myDataScoreboard.UpdateSessionID(SessionInfo.CurrentSessionID)


    End Sub

    ''' <summary>
    ''' Returns an empty string when no track is loaded, which is the state both reset methods leave
    ''' behind.
    ''' </summary>
    Private Function GetTrackName() As String
        If myTrackInformation Is Nothing Then
            Return ""
        End If
        Return myTrackInformation.TrackName
    End Function

    ''' <summary>
    ''' Forwards an options message to the UI queues while holding the scoreboard lock.
    ''' </summary>
    Public Sub HandleOptionsUIUpdateRequired(aMessage As UserOptionsUIUpdateMessage)
        SyncLock myLockObject
            SendUIUpdateMessage(aMessage)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each forced flag is queued to the communication shared memory as a HeartbeatMessage, so it
    ''' takes the same path as feed messages. The four -1 arguments are the same in every forced
    ''' flag.
    ''' </summary>
    Public Sub ForceGreenFlag()
        myCommunicationSharedMem.AddSingleMessageToQueue(New HeartbeatMessage(eTrackStatus.TrackGreen, -1, -1, -1, -1))
    End Sub

    Public Sub ForceYellowFlag()
        myCommunicationSharedMem.AddSingleMessageToQueue(New HeartbeatMessage(eTrackStatus.TrackYellow, -1, -1, -1, -1))
    End Sub

    Public Sub ForceFullCourseYellowFlag()
        myCommunicationSharedMem.AddSingleMessageToQueue(New HeartbeatMessage(eTrackStatus.TrackFCY, -1, -1, -1, -1))
    End Sub

    ''' <summary>
    ''' Same pattern as the other forced flags, with CheckeredFlag as the track status.
    ''' </summary>
    Public Sub ForceCheckeredFlag()
        myCommunicationSharedMem.AddSingleMessageToQueue(New HeartbeatMessage(eTrackStatus.CheckeredFlag, -1, -1, -1, -1))
    End Sub


    Private Sub StartDatabaseInterface(aSQLServerConnectionString As String)
        Throw New System.NotImplementedException("SQL Server Interface")
    End Sub

    'This is used when starting a new session to inject all the (e.g. static) Database message queued up in all existing Cars into the Db
    Private Sub SubmitAllDBMessagesFromAllCars()
        ' Messages are collected under the lock, but queued to the database outside it, so the
        ' lock is not held while the queue is filled.
        Dim lListOfMessagesToBeInserted As New List(Of DB_AbstractInsertionMessage)
        SyncLock myLockObject
            If Me.myRecoveryMode Then
                ' In recovery mode the cars are still asked for their messages, with True, but the
                ' result is thrown away.
                myDataScoreboard.GetAllDataBaseTimingMessagesFromAllCars(True)
            Else
                lListOfMessagesToBeInserted.AddRange(myDataScoreboard.GetAllDataBaseTimingMessagesFromAllCars(False)) ''Note this returns the Messages in the newest to oldest order. The Order is reversed in CarList(), if a more logical order is required
            End If
        End SyncLock

        ' The list is empty in recovery mode, so this guard only skips an empty loop.
        If Not Me.myRecoveryMode Then
            For i As Integer = 0 To lListOfMessagesToBeInserted.Count - 1
                myDatabaseSharedMem.AddInsertMessageToQueue(lListOfMessagesToBeInserted(i))
            Next
        End If
    End Sub

    Public Sub UpdateFormulaEPower(aDefaultPower As Integer, aPowerMode As Integer)
        myDataScoreboard.UpdateFormulaEPower(aDefaultPower, aPowerMode)
    End Sub

    ''' <summary>
    ''' Each report gets its own DatabaseSharedMem and SelectResultInbox, so its queries do not pass
    ''' through myDatabaseSharedMem. The new interface reuses the connection string of the current
    ''' one. The Guid is returned straight away, before the pooled work item has built the report.
    ''' </summary>
    Public Function CreateReport_Local2(aReportTitle As String, aCarProfileManager As BaseCarProfileManager, aReportProfile As ReportProfile, aListOfReportDefinitions As List(Of ReportDataDefinition), aCreationID As String) As Guid
        Dim lReportGuid As Guid = Guid.NewGuid
        Dim lDatabaseSharedMem As New DatabaseSharedMem
        Dim lDbInbox As New SelectResultInbox(lDatabaseSharedMem)

        Dim lDBInterface As BaseDatabaseInterface
        If TypeOf myDatabaseInterface Is SQLiteDatabaseInterface Then
            lDBInterface = New SQLiteDatabaseInterface(lDatabaseSharedMem, myDatabaseInterface.ConnectionString, False)
        Else
            Throw New System.NotImplementedException
        End If

        ' BuildReportAsync2 receives this Object array as its state, so the position of each
        ' element must match the order that method reads them in.
        ThreadPool.QueueUserWorkItem(AddressOf BuildReportAsync2, {aReportTitle, lReportGuid, "", aCarProfileManager, True, lDbInbox, lDatabaseSharedMem, lDBInterface, aReportProfile, aListOfReportDefinitions, aCreationID}) 'The True is a dummy - Minutes is not needed for Race Reports

        Return lReportGuid
    End Function


    ''' <summary>
    ''' Deletion is queued through the main myDatabaseSharedMem.
    ''' </summary>
    Public Sub DeleteSessionFromDatabase(aSessionID As Guid)
        SessionInformation.DeleteAllSessionEntriesFromDatabase(aSessionID, myDatabaseSharedMem)
    End Sub

    Public Sub DeleteSessionFromDatabase_Server(aConnectionString As String, aSessionID As String)
        StartDatabaseInterface(aConnectionString)
        ' A Nothing ID becomes an empty string, and each single quote is doubled before being
        ' spliced into the WHERE text, so a'b becomes 'a''b' inside the condition.
        Dim lEscapedSessionID As String = If(aSessionID, "").Replace("'", "''")
        ' The two status and link rows are queued first and processed at once. The remaining
        ' entries are deleted later on the thread pool.
        myDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("SessionStatusTable", "SessionID = '" & lEscapedSessionID & "'"))
        myDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("SessionUserLinkTable", "SessionID = '" & lEscapedSessionID & "'"))
        myDatabaseInterface.ProcessAllDataBaseTimingMessages(Nothing, Nothing)

        ThreadPool.QueueUserWorkItem(AddressOf DeleteSessionFromDatabase_ServerAsync, {aSessionID})
    End Sub
    ''' <summary>
    ''' state(0) holds the original, unescaped ID. Guid.Parse throws a FormatException when that
    ''' text is not a Guid.
    ''' </summary>
    Private Sub DeleteSessionFromDatabase_ServerAsync(state As Object)
        DeleteSessionFromDatabase(Guid.Parse(state(0)))
        myDatabaseInterface.ProcessAllDataBaseTimingMessages(Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Opens a fresh context for each call. ToList runs the query before Using disposes the
    ''' context, and the result holds the DriverIDs whose CarID and SessionID both match.
    ''' </summary>
    Public Function GetAllDriversForCar(aCarID As String, aSessionID As String) As List(Of String)
        Using lDBContext = BaseDatabaseInterface.GetDBContext(mySoftwareMode)
            Return lDBContext.DriverTables.
                Where(Function(drivers) drivers.CarID = aCarID And drivers.SessionID = aSessionID).
                Select(Function(drivers) drivers.DriverID).
                ToList()
        End Using
    End Function
    Public Sub AddDriverToCar(aCarID As String, aDriver As DriverDataItem)
        SyncLock myLockObject
            myDataScoreboard.AddDriverToCar(aCarID, aDriver)
        End SyncLock
    End Sub


    ''' <summary>
    ''' Object.Equals also copes with a Nothing SenderID, and the messages built in this file pass
    ''' DATA_DISTRIBUTION_UI_ID as their sender.
    ''' </summary>
    Public Shared Function IsMessageFromDataDistribution(aMessage As BaseUIUpdateMessage) As Boolean
        Return Object.Equals(aMessage.SenderID, DATA_DISTRIBUTION_UI_ID)
    End Function


#Region "IUIUpdateControl"


    Public ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID
        Get
            Return myControlID
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing rather than an empty array, so callers of this interface member must allow
    ''' for Nothing.
    ''' </summary>
    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        'DataDistribution does not listen to Database requests
        Return Nothing
    End Function


    Public Sub PaintControl(aSessionUIUpdateMessage As BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.PaintControl

    End Sub

    ''' <summary>
    ''' Only the first matching type branch runs. Message types not listed are ignored without any
    ''' error.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage

        If TypeOf anUpdateMessage Is CarUIUpdateMessage Then
            'Once we reach this point, it has already been added to the CarDataCache
            myDataScoreboard.HandleCarUIUpdateMessage(CType(anUpdateMessage, CarUIUpdateMessage))

        ElseIf TypeOf anUpdateMessage Is CategoryUIUpdateMessage Then
            myDataScoreboard.HandleCategoryUIUpdateMessage(CType(anUpdateMessage, CategoryUIUpdateMessage))

        ElseIf TypeOf anUpdateMessage Is TrackOptionsUIUpdateMessage Then 'U.I.

            Dim lMessage As TrackOptionsUIUpdateMessage = CType(anUpdateMessage, TrackOptionsUIUpdateMessage)
            'Note there is no Calculate Grid Pos send from DataDistribution to DataScoreRepository - this is done internally.
            UpdateUserDefinedTrackInformation(lMessage.FuelOnlyCutoffTime, lMessage.PitlaneNotAtStartFinish, lMessage.AllowFirstLapAsBest, lMessage.InLapRatio, lMessage.OutLapRatio, lMessage.UseDefaultMapAverageForExtrapolation)
            ' A track options message updates both the user-defined track information and the pit
            ' threshold lap times.
            HandlePitThresholdLapTimeListChanged(lMessage.LapTimePitStopThresholds)

        ElseIf TypeOf anUpdateMessage Is NLSStopTimesUIUpdateMessage Then
            myDataScoreboard.UpdateNLSPitStopTimesDefinition(CType(anUpdateMessage, NLSStopTimesUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is DriverOptionsUIUpdateMessage Then
            myDataScoreboard.HandleDriverOptionsUIUpdateMessage(CType(anUpdateMessage, DriverOptionsUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is TrackContourUIUpdateMessage2 Then
            myDataScoreboard.UpdateTrackMapDefinitionContainer(CType(anUpdateMessage, TrackContourUIUpdateMessage2))

        ElseIf TypeOf anUpdateMessage Is DriverOverrideUIUpdateMessage Then
            Dim lMessage As DriverOverrideUIUpdateMessage = CType(anUpdateMessage, DriverOverrideUIUpdateMessage)
            myDataScoreboard.HandleDriverOverrideUIUpdateMessage(lMessage)

        End If

    End Sub

    ''' <summary>
    ''' Together with RunsInUIThread and UseBulkInitialization, these constants describe how the UI
    ''' update manager should treat this non-painting control.
    ''' </summary>
    Public ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property


    Public ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property

    Public Property ReinitializationFlag As Boolean Implements IUIUpdateControl.ReinitializationFlag

#End Region

#Region "SharedMemory Messages"
    ''' <summary>
    ''' The ID is used for both of the first two constructor arguments, and the category is tied to
    ''' the current session. No duplicate check is made, so adding the same ID twice gives two
    ''' entries.
    ''' </summary>
    Public Sub AddCategory(anID As String)
        SyncLock myLockObject
            Dim lCategoryToBeAdded As New CategoryCorrelationItem(anID, anID, myUIUpdateManager, myDbInbox, Me.SessionInfo.CurrentSessionID)
            CategoryList.Add(lCategoryToBeAdded)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same as the other overload, with an explicit colour for the category.
    ''' </summary>
    Public Sub AddCategory(anID As String, aColor As Color)
        SyncLock myLockObject
            Dim lCategoryToBeAdded As New CategoryCorrelationItem(anID, anID, aColor, myUIUpdateManager, myDbInbox, Me.SessionInfo.CurrentSessionID)
            CategoryList.Add(lCategoryToBeAdded)

        End SyncLock
    End Sub

    'Removes a Category from the DataScoreboard.
    'Returns true if it had no Competitors assigned to it and was successfully deleted
    'Returns false if a Category was in use with Competitors and so could not be deleted.
    Public Function DeleteCategory(anID As String) As Boolean
        SyncLock myLockObject
            Dim lResults = From Categories In CategoryList Where Categories.CategoryID.Equals(anID)
            ' An unknown ID returns False, just as a category in use does, so the caller cannot
            ' tell the two apart.
            If lResults.Count = 0 Then
                Return False
            Else
                ' When an ID occurs more than once, only the first match is checked and removed.
                If lResults.ElementAtOrDefault(0).NumberOfCompetitors > 0 Then
                    Return False
                Else
                    CategoryList.Remove(lResults.ElementAtOrDefault(0))
                    Return True
                End If
            End If
        End SyncLock
    End Function


    ''' <summary>
    ''' Only enqueues to both queues. Nothing reaches listeners until BroadcastUIUpdateMessages is
    ''' called, as HandleSessionInfoMessage does at its end.
    ''' </summary>
    Public Sub SendUIUpdateMessage(message As BaseUIUpdateMessage)
        myUIUpdateManager.EnqueueMessageToBothQueues(message)
    End Sub


#End Region


End Class
