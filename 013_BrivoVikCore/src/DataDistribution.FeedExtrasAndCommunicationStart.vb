' Turns the extra timing-feed messages into scoreboard updates, UI update messages and queued
' database messages, and starts the network connection. Most message handlers take myLockObject so
' that they run one at a time with the rest of DataDistribution's shared state. A loop crossing
' also becomes sector time-line crossings when the track layout is overridden. Bulk-processing
' notifications switch UI update messages off and then back on, with a full refresh of registered
' controls at the end. StartCommunication checks the protocol, stops any running connection, can
' reset the session, publishes a connecting state and passes the connection details to a new
' background thread.
Imports System.Threading
Imports System.ComponentModel
Imports System.Threading.Thread
Imports System.Net.Sockets
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Configuration
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.SessionLogging
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports System.Windows.Forms
Imports System.Data.Common
Imports BeldeVel.Core.NETStandard.Logging

Partial Public Class DataDistribution
    Implements IUIUpdateControl

    ''' <summary>
    ''' Nothing about track distance is stored here; it is only forwarded as a UI update that
    ''' carries the safety-car flag.
    ''' </summary>
    Private Sub HandleCarTrackDistanceMessage(aMessage As CarTrackDistanceMessage)
        SyncLock myLockObject
            SendUIUpdateMessage(New TrackDistanceUIUpdateMessage(aMessage.CarID, aMessage.TrackDistance, aMessage.IsSafetyCar))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Looks for the competitor among all cars first and then among safety cars. The lap numbers
    ''' sent describe the lap in progress: a car with 12 laps completed and 4 laps in its current
    ''' stint is reported on lap 13, stint lap 5.
    ''' </summary>
    Private Sub HandleLoopCrossingMessage(aMessage As LoopCrossingMessage)
        SyncLock myLockObject
            'update sessioninfo with loop timing message - needed for replay restarting
            SessionInfo.CarOnTrackMessageReceived()

            Dim trackStatus As eTrackStatus
            'get track status from session info when unknown
            If aMessage.TrackStatus = eTrackStatus.Unknown Then
                trackStatus = SessionInfo.GetTrackStatus()
            Else
                trackStatus = aMessage.TrackStatus
            End If

            'locate car
            Dim carForCrossing = myDataScoreboard.FindFromListOfAllCars(aMessage.CompetitorNumber)
            ' Stays False unless the car is found only by the safety-car lookup.
            Dim isSafetyCar = False

            'handle if not found
            If carForCrossing Is Nothing Then
                carForCrossing = myDataScoreboard.FindFromListOfAllSafetyCars(aMessage.CompetitorNumber)
                If carForCrossing Is Nothing Then
                    ' An unknown competitor number is dropped silently. Leaving the method from
                    ' inside SyncLock still releases the lock.
                    Return
                Else
                    isSafetyCar = True
                End If
            End If

            'continue with processing
            'send to UI
            SendUIUpdateMessage(New LoopCrossingUIUpdateMessage(aMessage.CompetitorNumber, Guid.Empty, aMessage.LoopNumber, aMessage.CrossingSessionTime, aMessage.CrossingTimeOfDay, carForCrossing.GetNumberOfLapsInCurrentStint + 1, carForCrossing.NumberOfLapsCompleted + 1, trackStatus, isSafetyCar))

            'Fire advtimingtimelinecrossing message if in sector mode
            If myTrackInformation IsNot Nothing Then
                ' Sector crossings are built only for an overridden track layout; otherwise only
                ' the loop crossing UI message above is sent.
                If myTrackInformation.IsOverridden Then
                    Dim allSectors As New List(Of SectorInfo)
                    allSectors.AddRange(myTrackInformation.ListOfOnTrackSectors)
                    allSectors.AddRange(myTrackInformation.ListOfPitSectors)
                    allSectors.AddRange(myTrackInformation.ListOfSpeedSectors)
                    allSectors.AddRange(myTrackInformation.ListOfNonTrackSectors)
                    ' Sector end lines are compared as strings, so loop 3 matches every sector
                    ' whose EndTimeLine is "3".
                    Dim loopNumberString = aMessage.LoopNumber.ToString
                    Dim matchingSectors = From sect In allSectors Where sect.EndTimeLine = loopNumberString

                    ' One loop can close several sectors across the on-track, pit, speed and
                    ' non-track lists, and each match produces its own crossing.
                    For Each item In matchingSectors
                        'calculate isfinishline
                        Dim isFinishLine = (myTrackInformation.ListOfOnTrackSectors.Contains(item) AndAlso myTrackInformation.ListOfOnTrackSectors.IndexOf(item) = myTrackInformation.ListOfOnTrackSectors.Count - 1)
                        'reference time of day vs receipt time of day for sector measurement
                        Dim sessionTime = SessionInfo.GetTimeOfDayFromSessionTime(aMessage.CrossingSessionTime)
                        ' A result of -1 is treated as having no time of day, and the sector
                        ' crossing is skipped rather than sent.
                        If sessionTime <> -1 Then
                            Dim newMessage As New AdvSectorTimeLineCrossing(carForCrossing.CarID, aMessage.LoopNumber, sessionTime, -1, isFinishLine, aMessage.CrossingSessionTime, False)
                            ' Runs on the same thread while myLockObject is still held. SyncLock
                            ' is re-entrant, so a lock taken inside that handler does not block
                            ' here.
                            HandleAdvSectorTimeLineCrossing(newMessage)
                        End If
                    Next
                End If
            End If


        End SyncLock
    End Sub

    Private Sub HandleKilowattMessage(aMessage As KilowattMessage)
        SyncLock myLockObject
            ' The scoreboard is updated before the UI message is sent, so controls that read the
            ' scoreboard see the new power mode.
            myDataScoreboard.HandleKilowattMessage(aMessage)
            SendUIUpdateMessage(New KilowattUIUpdateMessage(aMessage.CarID, Guid.Empty, aMessage.TimeInSession, aMessage.PowerMode))
        End SyncLock
    End Sub

    Private Sub HandleAttackModeMessage(aMessage As AttackModeMessage)
        SyncLock myLockObject
            myDataScoreboard.HandleAttackModeMessage(aMessage)
        End SyncLock
    End Sub

    Private Sub HandleStintTyresMessage(aMessage As StintTyresMessage)
        ' Declared outside the lock so the result can be queued after the lock is released.
        Dim dbMessage As DbStintTyreMessage = Nothing
        SyncLock myLockObject
            dbMessage = myDataScoreboard.HandleStintTyresMessage(aMessage)
        End SyncLock
        ' While myRecoveryMode is set, the scoreboard still updates but nothing is queued for the
        ' database.
        If dbMessage IsNot Nothing And Not myRecoveryMode Then
            _dbMessagesForSending.Add(dbMessage)
        End If
    End Sub

    Private Sub HandlePushToPassMessage(aMessage As PushToPassMessage)
        SyncLock myLockObject
            SendUIUpdateMessage(New PushToPassUIUpdateMessage(aMessage.CarID, Guid.Empty, aMessage.TimeInSession, aMessage.RemainingPushToPass, aMessage.RemainingPushToPassInCurrentEvent, aMessage.PushToPassActive))
            ' Guid.Empty means the car has no current lap. The push-to-pass UI message above is
            ' still sent, but no lap tag is stored or shown.
            Dim lapID = myDataScoreboard.GetLapIdForCar(aMessage.CarID)
            If lapID <> Guid.Empty Then
                'save in database
                _dbMessagesForSending.Add(New DbInsertLapNumericTagMessage(lapID, Globals.P2P_REMAINING_LAP_NUMERIC_TAG_INFO.IDString, aMessage.RemainingPushToPass.Value))
                ' Carries the same remaining count as the database message, but uses the tag's
                ' numeric ID where the database message uses its IDString.
                SendUIUpdateMessage(New LapNumericTagUIUpdateMessage(aMessage.CarID, Guid.Empty, Guid.Empty, lapID, Globals.P2P_REMAINING_LAP_NUMERIC_TAG_INFO.ID, aMessage.RemainingPushToPass.Value))
            End If
        End SyncLock
    End Sub

    Private Sub HandleJokerMessage(aMessage As JokerMessage)
        SyncLock myLockObject
            myDataScoreboard.HandleJokerMessage(aMessage)
        End SyncLock
    End Sub

    Private Sub HandleBasicTowInformationMessage(aMessage As BasicTowInformationMessage)
        SyncLock myLockObject
            SendUIUpdateMessage(New BasicTowInformationUIUpdateMessage(aMessage.CarID, Guid.Empty, aMessage.NonTowPosition, aMessage.NonTowBestLapNumber, aMessage.NonTowBestLapTime))
        End SyncLock
    End Sub

    Private Sub HandleIndyCarQualifyingMessage(aMessage As IndyCarQualifyingMessage)
        SyncLock myLockObject
            Dim newQualifyingMessage As New IndyCarQualifyingUIUpdateMessage(aMessage.CarId, aMessage.Position, aMessage.Position2, aMessage.WarmupTime, aMessage.Lap1QualifyingTime, aMessage.Lap2QualifyingTime, aMessage.Lap3QualifyingTime, aMessage.Lap4QualifyingTime, aMessage.TotalQualifyingTime, aMessage.Lap1DiffToLeader, aMessage.Lap2DiffToLeader, aMessage.Lap1QualifyingMessage, aMessage.Lap2QualifyingMessage, aMessage.AttemptNumber)
            ' The key joins car and attempt, so car 7 on attempt 2 becomes "7_2". A later message
            ' for the same attempt replaces the cached one, and other attempts stay cached.
            _indyCarQualifyingCache($"{aMessage.CarId}_{aMessage.AttemptNumber}") = newQualifyingMessage
            SendUIUpdateMessage(newQualifyingMessage)
        End SyncLock
    End Sub

    Private Sub HandlePitCommitBlendMessage(aMessage As PitCommitBlendMessage)
        SyncLock myLockObject
            SendUIUpdateMessage(New PitCommitBlendUIUpdateMessage(aMessage.CarID, aMessage.ElapsedTime, Guid.Empty, aMessage.PitCommitAction))
        End SyncLock
    End Sub

    Private Sub HandleChampionshipPointsMessage(aMessage As ChampionshipPointsMessage)
        SyncLock myLockObject
            SendUIUpdateMessage(New ChampionshipPointsUIUpdateMessage(aMessage.CarId, aMessage.TeamPoints, aMessage.DriverPoints, aMessage.TeamPointsBefore, aMessage.DriverPointsBefore, aMessage.TeamPointsThisRace, aMessage.DriverPointsThisRace))
        End SyncLock
    End Sub

    Private Sub HandleLapsLedMessage(aMessage As LapsLedMessage)
        SyncLock myLockObject
            SendUIUpdateMessage(New LapsLedUIUpdateMessage(aMessage.CarId, aMessage.LapsLed))
        End SyncLock
    End Sub

    Private Sub HandleTrackLimitsWarningMessage(aMessage As TrackLimitsWarningMessage)
        SyncLock myLockObject
            ' The recovery flag is passed through, so recovery handling is decided inside the
            ' scoreboard.
            myDataScoreboard.HandleTrackLimitsWarningMessage(aMessage, myRecoveryMode)
        End SyncLock
    End Sub

    Private Sub HandleDeletedLapMessage(aMessage As DeletedLapMessage)
        SyncLock myLockObject
            myDataScoreboard.HandleDeletedLapMessage(aMessage)
        End SyncLock
    End Sub

    Private Sub HandlePositionUpdateMessage(aMessage As PositionUpdateMessage)
        SyncLock myLockObject
            myDataScoreboard.HandlePositionUpdateMessage(aMessage)
        End SyncLock
    End Sub

    Private Sub HandleSignallingMessage(aMessage As SignallingMessage)
        SyncLock myLockObject
            ' Computed once before the switch, so a light change is stamped with one session time
            ' and its matching time of day.
            Dim sessionTime = SessionInfo.GetCorrectedSessionTime()
            Dim timeOfDay = SessionInfo.GetTimeOfDayFromSessionTime(sessionTime)
            ' The signalling type is matched case-insensitively, and types other than pit entry
            ' and pit exit are ignored.
            Select Case aMessage.SignallingType.ToLower()
                Case "pitentry"
                    ' Only a real change is stored and broadcast. Repeating the current status
                    ' sends nothing.
                    If aMessage.Status <> SessionInfo.PitEntryLightStatus Then
                        SessionInfo.SetPitEntryLightStatus(aMessage.Status)
                        ' True marks a pit entry light, and the False in the pit exit branch marks
                        ' a pit exit light.
                        SendUIUpdateMessage(New PitLightChangedUIUpdateMessage(True, aMessage.Status, sessionTime, timeOfDay))
                    End If
                Case "pitexit"
                    If aMessage.Status <> SessionInfo.PitExitLightStatus Then
                        SessionInfo.SetPitExitLightStatus(aMessage.Status)
                        SendUIUpdateMessage(New PitLightChangedUIUpdateMessage(False, aMessage.Status, sessionTime, timeOfDay))
                    End If
                Case Else
            End Select
        End SyncLock
    End Sub

    Private Sub HandleTimingFeedResultsMessage(aMessage As TimingFeedResultsMessage)
        SyncLock myLockObject
            SendUIUpdateMessage(New TimingFeedResultsUIUpdateMessage(aMessage.CarId, Guid.Empty, aMessage.Position, aMessage.PositionInClass, aMessage.BestLapTime, aMessage.GapToLeader, aMessage.GapToClassLeader))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Starting sets both this class's flag and the manager's block. Complete clears them and
    ''' refreshes every control once, so controls catch up after the bulk work. During a replay,
    ''' Starting is ignored, so the flag stays False and Complete does no refresh.
    ''' </summary>
    Private Sub HandleBulkProcessingNotificationMessage(message As BulkProcessingNotificationMessage)
        Select Case message.ProcessingType
            Case eBulkProcessingType.BulkProcessingStarting
                'do not block ui update messages during when processing replay in real time
                If IsReplayRunning Then
                    Return
                End If
                SyncLock myLockObject
                    BLOCK_UI_UPDATE_MESSAGES = True
                    myUIUpdateManager.BlockUIUpdateMessages = True
                End SyncLock
            Case eBulkProcessingType.BulkProcessingComplete
                SyncLock myLockObject
                    ' The guard means a Complete with no effective Starting before it does
                    ' nothing, which avoids a needless full refresh.
                    If BLOCK_UI_UPDATE_MESSAGES Then
                        BLOCK_UI_UPDATE_MESSAGES = False
                        myUIUpdateManager.BlockUIUpdateMessages = False
                        RefreshAllUIControls()
                    End If
                End SyncLock
        End Select
    End Sub

    ''' <summary>
    ''' The new control gets the current cars, categories, track information, scoreboard and
    ''' statistics settings. All of them are read under the lock, so handlers cannot change them
    ''' while they are being passed.
    ''' </summary>
    Public Sub RegisterIUIUpdateControl(aControl As IUIUpdateControl)
        SyncLock myLockObject
            myUIUpdateManager.RegiesterIUIUpdateControl(aControl, myDataScoreboard.ListOfCars, myDataScoreboard.CategoryList, myTrackInformation, myDataScoreboard, StatsSettingsContainer)
        End SyncLock
    End Sub

    Public Sub DeregisterIUIUpdateControl(aControl As IUIUpdateControl)
        SyncLock myLockObject
            myUIUpdateManager.DeregisterIUIUpdateControl(aControl)
        End SyncLock
    End Sub

    Public Sub RefreshAllUIControls()
        SyncLock myLockObject
            myUIUpdateManager.RefreshAllControls(myDataScoreboard.ListOfCars, myDataScoreboard.CategoryList, myTrackInformation, myDataScoreboard, StatsSettingsContainer)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The graph names below are fixed display strings that take no account of state.
    ''' </summary>
    Public Function GetBasicGraphName() As String
        Return "Lap Graph"
    End Function

    Public Function GetRaisingAverageGraphName() As String
        Return "Raising Average Graph"
    End Function

    Public Function GetGapGraphName() As String
        Return "Old Gap Graph"
    End Function

    Public Function GetStintGraphName() As String
        Return "Stint Graph"
    End Function

    Public Sub UpdateXBestNumberOfLaps(aNumberOfLaps As Integer)
        ' The settings container is updated before the scoreboard recalculates, so later
        ' registrations and refreshes pass the new value.
        StatsSettingsContainer.XBestLapsQuantity = aNumberOfLaps
        SyncLock myLockObject
            myDataScoreboard.UpdateXBestNumberOfLaps(aNumberOfLaps)
        End SyncLock
    End Sub

    Public Sub UpdateMovingLaptimeAverageNumberOfLaps(newWindowSize As Integer, numberOfLapsInAverage As Integer)
        ' Both values are kept in the settings container and passed to the scoreboard in the same
        ' order.
        StatsSettingsContainer.MovingLaptimeAverageWindowSize = newWindowSize
        StatsSettingsContainer.MovingLaptimeAverageXBestLaps = numberOfLapsInAverage
        SyncLock myLockObject
            myDataScoreboard.UpdateMovingLaptimeAverageNumberOfLaps(newWindowSize, numberOfLapsInAverage)
        End SyncLock
    End Sub

    Public Sub UpdatePercentForXPercentBestLaps(aPercent As Integer)
        StatsSettingsContainer.XPercentBestLapsPercentage = aPercent
        SyncLock myLockObject
            myDataScoreboard.UpdatePercentForXPercentBestLaps(aPercent)
        End SyncLock
    End Sub

    Public Sub UpdateSoftwareState()
        ' Sends the current state, status and the connection and database status strings, with
        ' this object's ControlID, without taking myLockObject.
        SendUIUpdateMessage(New SoftwareStatusUIUpdateMessage(Guid.Empty, ControlID, mySoftwareState, mySoftwareStatus, myConnectionInterfaceStatusString, myDatabaseInterfaceStatusString))
    End Sub

    Public ReadOnly Property CommunicationInterface As ICommunicationInterface
        Get
            Return myCommProtocol
        End Get
    End Property

    Public ReadOnly Property IsNetworkConnected As Boolean
        Get
            ' Connected only when at least one connection exists and every connection reports
            ' Connected. For example, one Connected and one disconnected connection gives False.
            ' The single-connection branch gives the same answer as All.
            If myCommProtocol IsNot Nothing Then
                Dim currentStatus = myCommProtocol.ConnectionStatus
                If currentStatus Is Nothing OrElse currentStatus.Count <= 0 Then
                    Return False
                End If
                If currentStatus.Count = 1 Then
                    Return currentStatus(0).ConnectionStatus = eCommunicationInterfaceStatus.Connected
                End If
                Return currentStatus.All(Function(x) x.ConnectionStatus = eCommunicationInterfaceStatus.Connected)
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property IsReplayRunning As Boolean
        Get
            ' A ReplayRunning software status alone is enough. Otherwise every connection must
            ' report ReplaySocketAccepted, with an empty or missing list counting as False.
            If mySoftwareStatus = eSoftwareStatus.ReplayRunning Then
                Return True
            End If
            If myCommProtocol IsNot Nothing Then
                Dim currentStatus = myCommProtocol.ConnectionStatus
                If currentStatus Is Nothing OrElse currentStatus.Count <= 0 Then
                    Return False
                End If
                If currentStatus.Count = 1 Then
                    Return currentStatus(0).ConnectionStatus = eCommunicationInterfaceStatus.ReplaySocketAccepted
                End If
                Return currentStatus.All(Function(x) x.ConnectionStatus = eCommunicationInterfaceStatus.ReplaySocketAccepted)
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The order matters: check the protocol, end the old connection, reset if asked, publish the
    ''' connecting state, then start the thread. The caller's completion action is handed to the
    ''' thread, or invoked here when the protocol is rejected.
    ''' </summary>
    Public Sub StartCommunication(aConnectionSettings As List(Of BeldeVel.Core.NETStandard.Communication.SocketConnectionInformation), aProtocolID As Guid, aResetScoreboard As Boolean, anOptions As CommunicationInterfaceOptions, aConnectionCompletedAction As Action)
        If CommunicationInterfaceFactory.IsProtocolValidForLiveConnection(aProtocolID) = False Then
            MessageBox.Show("The selected championship cannot be used to connect to the network.  If believe this message is shown in error, please contact support@timing-vendor.example", "Cannot run replay", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The completion action still runs after a rejected protocol, so a caller waiting for
            ' it is not left hanging. The existing connection is left untouched.
            aConnectionCompletedAction.Invoke()
            Return
        End If
        ' The old connection is ended only when both its thread and its protocol exist.
        If myCommThread IsNot Nothing And myCommProtocol IsNot Nothing Then
            EndCommunication()
        End If
        ' StartNewSession must come before UpdateTrackInfoForAllCars, because the cars are updated
        ' with the new CurrentSessionID. Clients are told about the reset before the new session
        ' starts.
        If aResetScoreboard Then
            CarryOutReset()
            TryToSendSessionResetMessageToClients(anOptions)
            StartNewSession(aProtocolID, myEventID, myRecoveryMode)
            myDataScoreboard.UpdateTrackInfoForAllCars(SessionInfo.CurrentSessionID, StatsSettingsContainer)
        End If
        ' For these two protocol IDs, the reset choice is passed to the protocol as
        ' "resetscoreboard" = "1" or "0". The options are read-only, so they are copied, changed
        ' and wrapped again, and any earlier value for that key is overwritten.
        If aProtocolID = Guid.Parse("{CF10CA3B-522D-4CB8-835A-761A1C2908BE}") OrElse aProtocolID = Guid.Parse("{8FB05E94-F054-4334-B83A-B5A36FE51E8D}") Then
            'Handle the timing protocols in another way
            Dim additionalInfo As Dictionary(Of String, String) = anOptions.AdditionalConnectionInformation.ToDictionary(Function(p) p.Key, Function(p) p.Value)
            additionalInfo.Item("resetscoreboard") = If(aResetScoreboard, "1", "0")
            anOptions.AdditionalConnectionInformation = New System.Collections.ObjectModel.ReadOnlyDictionary(Of String, String)(additionalInfo)
        End If

        ' Only the first connection is named in the status text, and only when the list is not
        ' empty.
        If aConnectionSettings.Count > 0 Then
            myConnectionInterfaceStatusString = "Connecting to " & aConnectionSettings(0).ToString & " with " & CommunicationInterfaceFactory.GetProtocolNameFromID(aProtocolID) & " protocol"
            logger.InfoExt("{3E955FBC-F3CE-4D4B-A24C-0058570E277C}", myConnectionInterfaceStatusString)
        Else
            myConnectionInterfaceStatusString = "Connecting " & " with " & CommunicationInterfaceFactory.GetProtocolNameFromID(aProtocolID) & " protocol"
            logger.InfoExt("{5B43C981-18D6-4077-9656-F1821854C47C}", myConnectionInterfaceStatusString)
        End If

        ' Each pair is joined with its own ToString, giving text like "[key, value] / [key,
        ' value]".
        Dim optionsString = String.Join(" / ", anOptions.AdditionalConnectionInformation)
        logger.InfoExt("{841F7BE8-4FBF-4EB7-9A2B-748819C8C52A}", "Options: " & optionsString)
        ' The connecting state is broadcast before the thread starts, so the UI shows it for the
        ' whole connection attempt.
        mySoftwareState = eSoftwareState.Connecting
        mySoftwareStatus = eSoftwareStatus.ConnectingToNetwork
        UpdateSoftwareState()
        'Start new thread
        Dim aConnectionInformation As New NetworkConnectionInformationClass(aConnectionSettings, aProtocolID, anOptions, aConnectionCompletedAction)
        myCommThread = New Thread(AddressOf StartCommunicationThread)
        myCommThread.Name = "Communication Thread"
        ' As a background thread it does not keep the process alive when the application closes.
        myCommThread.IsBackground = True
        myCommThread.Start(aConnectionInformation)
    End Sub
End Class
