' Ties a timing scoreboard to its UI and data sources by building, in a fixed order, shared
' database memory, a select-result inbox, a UI update message manager, session information and the
' scoreboard, then linking them to each other. Mode setters write the new flag to SessionInfo,
' re-rank the scoreboard under the shared lock and then resubmit database messages for all cars.
' In the view-mode constructor a WinForms timer refreshes the UI every 100 ms by pushing a session
' status message with the car and category lists through the UI update manager, and a one-shot
' threading timer starts the message processing loop. That constructor can also start a
' communication server that answers clients with ReadInTable output for the current session.
Imports System.Threading
Imports System.Threading.Thread
Imports BeldeVel.Core.NETStandard.Logging
Imports MySqlConnector
Imports System.Data.SqlTypes
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.BrivoVikCoreGlobals.eSoftwareMode
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports BeldeVel.ReportGeneration
Imports BrivoVik.DAL
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports Newtonsoft.Json

Partial Public Class DataDistribution
	Implements UIUpdate.Interfaces.IUIUpdateControl

	Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

	''' <summary>
	''' Fixed identity of this control in the UI update system; both constructors copy it into
	''' myControlID, which is then passed to DataScoreboard.
	''' </summary>
	Public Shared ReadOnly DATA_DISTRIBUTION_UI_ID As Guid = Guid.Parse("CBE8CA12-15DD-4DE5-A394-F5FD1D9C6A8D")

	Public Event ShowMessageBoxToUser(aMessage As String, aCaption As String)
	''' <summary>
	''' Shared with UIUpdateMessageManager; the mode setters and UpdateUIControls hold it while
	''' touching the scoreboard.
	''' </summary>
	Private myLockObject As New Object

	Private myRecoveryMode As Boolean = False

	Private scoreboardThread As Thread
	Private myDbInbox As SelectResultInbox

	Private mySoftwareMode As BrivoVikCoreGlobals.eSoftwareMode
	Public Property SessionInfo As SessionInformation
	Private myDataScoreboard As DataScoreboard
	Private myEventID As Guid
	Private myCurrentEventName As String = ""

	Private myEventBlockEnabled As Boolean = False
	Private myEventFilterArray() As String
	Private myEventFilterBlockArray() As String

	Private myTrackInformation As TrackDefinition

	Private myUIUpdateManager As UIUpdateMessageManager

	Public Event ClassLeaderChangedEvent()
	''' <summary>
	''' Forced to True by the full-software constructor and taken from blockUIMessages in the
	''' view-mode constructor.
	''' </summary>
	Private BLOCK_UI_UPDATE_MESSAGES As Boolean = False

	Private mySortScoreboardAtSectors As Boolean = True
	Private mySoftwareState As eSoftwareState = eSoftwareState.Instanciated

	Private mySoftwareStatus As eSoftwareStatus = eSoftwareStatus.Initializing

	Private myConnectionInterfaceStatusString As String = ""
	Private myDatabaseInterfaceStatusString As String = ""

	Private ReadOnly _dbMessagesForSending As New List(Of UIUpdate.Database.IUIDbMessage)()
	''' <summary>
	''' Set only by the view-mode constructor and left Nothing after the other one.
	''' </summary>
	Private ReadOnly _getInitializationMessages As Func(Of Guid, List(Of UIUpdate.Interfaces.IUIUpdateMessage))
	Private ReadOnly _indyCarQualifyingCache As New Dictionary(Of String, IndyCarQualifyingUIUpdateMessage)()

	Private myCommunicationServer As CommunicationServer
	Private myTSServerTakeMessagesDirectly As Boolean

	Public ReadOnly Property CommunicationServerStarted As Boolean
		Get
			' False whenever no server was built, which is the case for the full-software
			' constructor and for view mode with aTSServerEnabled False.
			Return myCommunicationServer IsNot Nothing AndAlso myCommunicationServer.IsStarted
		End Get
	End Property

	Public Property StatsSettingsContainer As StatisticsSettingsContainer = New StatisticsSettingsContainer()
	Public Property RaceProjSettingsContainer As RaceProjectionSettingsContainer
	Public Property DrivingTimeCalculationSettingsContainer As DrivingTimeCalculationSettingsContainer = New DrivingTimeCalculationSettingsContainer()
	Public Property OptionsSettingsContainer As OptionsSettingsContainer = New OptionsSettingsContainer()

	Public Property SortScoreboardAtSectors As Boolean
		Get
			Return mySortScoreboardAtSectors
		End Get
		Set(value As Boolean)
			' Only a real change is forwarded. The constructors set this before myDataScoreboard
			' exists, so the Nothing check skips forwarding and the field value is instead handed
			' to the DataScoreboard constructor. For example, with the default True and an
			' argument of False, only the field changes.
			If mySortScoreboardAtSectors <> value Then
				mySortScoreboardAtSectors = value
				If myDataScoreboard IsNot Nothing Then
					myDataScoreboard.SortScoreboardAtSectors = value
				End If
			End If
		End Set
	End Property

	Public ReadOnly Property DbInbox As SelectResultInbox
		Get
			Return myDbInbox
		End Get
	End Property

	Public ReadOnly Property DataScoreboard As DataScoreboard
		Get
			Return myDataScoreboard
		End Get
	End Property

	Public ReadOnly Property UIUpdateManager As UIUpdateMessageManager
		Get
			Return myUIUpdateManager
		End Get
	End Property

	Public ReadOnly Property CurrentSessionID As Guid
		Get
			' Relies on SessionInfo, which both constructors assign before anything else can read
			' it.
			Return SessionInfo.CurrentSessionID
		End Get
	End Property

	Public Property RaceModeAuto As Boolean
		Get
			Return SessionInfo.RaceModeAuto
		End Get
		Set(value As Boolean)
			SessionInfo.RaceModeAuto = value
		End Set
	End Property

	Public ReadOnly Property RaceModeManual As Boolean
		Get
			Return Not RaceModeAuto
		End Get
	End Property

	Public Property IsRaceModeSelected As Boolean
		Get
			Return SessionInfo.IsRaceModeSelected
		End Get
		Set(value As Boolean)
			' SessionInfo is written first because UpdateRaceMode reads both flags back from it.
			' The resubmission runs after the lock is released.
			SessionInfo.IsRaceModeSelected = value
			SyncLock myLockObject
				myDataScoreboard.UpdateRaceMode(SessionInfo.IsRaceModeSelected, SessionInfo.IsWecQualiMode)
			End SyncLock
			SubmitAllDBMessagesFromAllCars()
		End Set
	End Property

	Public Property IsWecQualiMode As Boolean
		Get
			Return SessionInfo.IsWecQualiMode
		End Get
		Set(value As Boolean)
			' Same order as IsRaceModeSelected: store the flag, re-rank under the lock, then
			' resubmit outside it.
			SessionInfo.IsWecQualiMode = value
			SyncLock myLockObject
				myDataScoreboard.UpdateRaceMode(SessionInfo.IsRaceModeSelected, SessionInfo.IsWecQualiMode)
			End SyncLock
			SubmitAllDBMessagesFromAllCars()
		End Set
	End Property

	Public ReadOnly Property CategoryList As BindingList(Of CategoryCorrelationItem)
		Get
			Return myDataScoreboard.CategoryList
		End Get
	End Property

	Public ReadOnly Property TandSMessageReceiver As ITandSMessageRecevier
		Get
			' Hands out the shared memory created in both constructors, typed as the receiver
			' interface.
			Return myCommunicationSharedMem
		End Get
	End Property

	Public ReadOnly Property ListOfCars As List(Of CarDataItem)
		Get
			Return myDataScoreboard.ListOfCars
		End Get
	End Property

	Public Property ClassLeaderChanged As Boolean
		Get
			Return myDataScoreboard.ClassLeaderChanged
		End Get
		Set(value As Boolean)
			myDataScoreboard.ClassLeaderChanged = value
		End Set
	End Property

	Public ReadOnly Property SoftwareState As eSoftwareState
		Get
			Return mySoftwareState
		End Get
	End Property

	Public ReadOnly Property SoftwareStatus As eSoftwareStatus
		Get
			Return mySoftwareStatus
		End Get
	End Property

	Public Property ForceExtrapolatedSessionTime As Boolean = False

	Public Sub New()
		' Defaults are scoreboard sorting at sectors and fresh race projection settings. The
		' delegated constructor uses full-software mode and starts neither timer nor thread.
		Me.New(True, New RaceProjectionSettingsContainer())

	End Sub

	Public Sub New(ByVal aSortScoreboardAtSectors As Boolean, ByVal aRaceProjectionSettingsContainer As RaceProjectionSettingsContainer)
		' Created first because the inbox, UI manager, SessionInfo and scoreboard all receive this
		' same instance.
		myDatabaseSharedMem = New DatabaseSharedMem

		myControlID = DATA_DISTRIBUTION_UI_ID
		ReinitializationFlag = False
		myCommunicationSharedMem = New CommunicationInterfaceSharedMem
		Me.RaceProjSettingsContainer = aRaceProjectionSettingsContainer

		mySoftwareMode = BrivoVikCoreGlobals.eSoftwareMode.FullSoftware
		BLOCK_UI_UPDATE_MESSAGES = True
		Me.SortScoreboardAtSectors = aSortScoreboardAtSectors

		myDbInbox = New SelectResultInbox(myDatabaseSharedMem)

		'***************************************************
		'These ListOfCars and CategoryList variables cannot be set to the ones in myDataScoreboard, since myDataScoreboard gets set later (as it needs myDbInbox)
		'And myDbInbox cannot be set late as the myUIUpdateManager needs it to be initialized at instanciation and since its a final item can't overwrite it.
		'Create to dummy lists to pass to myUIUdateManager, then after myDataScoreboard is created, set myUIUpdateManager.DataScoreboard to myDataScoreboard.
		'This ensures all the UI update references are correct even if myDataScoreboard gets a new instance.
		Dim ListOfCars As New List(Of CarDataItem)
		Dim CategoryList As New BindingList(Of CategoryCorrelationItem)
		myUIUpdateManager = New UIUpdateMessageManager(myDbInbox, myDatabaseSharedMem, myLockObject, ListOfCars, CategoryList, StatsSettingsContainer)

		SessionInfo = New SessionInformation(myDatabaseSharedMem, myUIUpdateManager, Me)
		myUIUpdateManager.SessionInfo = SessionInfo

		' This path starts with no default category, an empty car list and a new Random.
		myDataScoreboard = New DataScoreboard(myDatabaseSharedMem, myDbInbox, SessionInfo, False, New List(Of CarDataItem), New Random, myUIUpdateManager, Me.SortScoreboardAtSectors, RaceProjSettingsContainer, ListOfCars, CategoryList, myControlID)
		myUIUpdateManager.DataScoreboard = myDataScoreboard

		myEventID = Guid.NewGuid
		RegisterIUIUpdateControl(Me)
	End Sub


	Public Sub New(ByVal addDefaultCategory As Boolean, ByVal aListOfAllCars As List(Of CarDataItem), ByVal aRand As Random, ByVal aSortScoreboardAtSectors As Boolean, ByVal aTSServerEnabled As Boolean, ByVal aTSServerListeningPort As Integer, ByVal aRaceProjectionSettingsContainer As RaceProjectionSettingsContainer, ByVal aGetInitializationMessages As Func(Of Guid, List(Of UIUpdate.Interfaces.IUIUpdateMessage)), ByVal aTSServerTakeMessagesDirectly As Boolean, ByVal blockUIMessages As Boolean)
		myDatabaseSharedMem = New DatabaseSharedMem

		myControlID = DATA_DISTRIBUTION_UI_ID
		ReinitializationFlag = False

		BLOCK_UI_UPDATE_MESSAGES = blockUIMessages
		' View mode takes its initial cars, category default and Random from the caller, unlike
		' the parameterless path.
		mySoftwareMode = BrivoVikCoreGlobals.eSoftwareMode.ViewMode
		_getInitializationMessages = aGetInitializationMessages
		myCommunicationSharedMem = New CommunicationInterfaceSharedMem
		Me.RaceProjSettingsContainer = aRaceProjectionSettingsContainer
		' The server's callback goes through GetAllMessages, so each request reads whatever
		' session is current at that moment, not the one at construction.
		If aTSServerEnabled Then
			myTSServerTakeMessagesDirectly = aTSServerTakeMessagesDirectly
			myCommunicationServer = New CommunicationServer(aTSServerListeningPort, Function(x) GetAllMessages(x))
		End If

		Me.SortScoreboardAtSectors = aSortScoreboardAtSectors

		myDbInbox = New SelectResultInbox(myDatabaseSharedMem)

		'***************************************************
		'These ListOfCars and CategoryList variables cannot be set to the ones in myDataScoreboard, since myDataScoreboard gets set later (as it needs myDbInbox)
		'And myDbInbox cannot be set late as the myUIUpdateManager needs it to be initilized at instanciation and since its a final item can't overwrite it.
		'Create to dummy lists to pass to myUIUdateManager, then after myDataScoreboard is created, set myUIUpdateManager.DataScoreboard to myDataScoreboard.
		'This ensures all the UI update references are correct even if myDataScoreboard gets a new instance.
		Dim ListOfCars As New List(Of CarDataItem)
		Dim CategoryList As New BindingList(Of CategoryCorrelationItem)
		myUIUpdateManager = New UIUpdateMessageManager(myDbInbox, myDatabaseSharedMem, myLockObject, ListOfCars, CategoryList, StatsSettingsContainer)

		SessionInfo = New SessionInformation(myDatabaseSharedMem, myUIUpdateManager, Me)
		myUIUpdateManager.SessionInfo = SessionInfo
		myDataScoreboard = New DataScoreboard(myDatabaseSharedMem, myDbInbox, SessionInfo, addDefaultCategory, aListOfAllCars, aRand, myUIUpdateManager, Me.SortScoreboardAtSectors, RaceProjSettingsContainer, ListOfCars, CategoryList, myControlID)
		myUIUpdateManager.DataScoreboard = myDataScoreboard

		myEventID = Guid.NewGuid
		RegisterIUIUpdateControl(Me)
		' Only this constructor sets up the event filters and starts the UI timer and the
		' processing thread.
		SetEventFilterArray()


		' 100 ms between UI refreshes; combined with the ten-tick flash counter this gives a blink
		' state that flips about once per second.
		myControlUpdateTimer.Interval = 100
		AddHandler myControlUpdateTimer.Tick, AddressOf HandleUpdateUIControlstimerTick
		StartUIUpdateTimer()
		StartScoreboardMessageProcessingThread()
	End Sub

	Private Function GetAllMessages(clientVersion As Integer) As IEnumerable(Of String)
		' Passes the client's version through unchanged, together with the session current at
		' request time.
		Return ReadInTable(SessionInfo.CurrentSessionID, clientVersion)
	End Function

	Private myControlUpdateTimer As New Windows.Forms.Timer
	Private myScoreboardLoopCounter As Integer = 0
	Private myTimerShouldContinue As Boolean = True
	Private myFlashCounter As Integer = 0
	Private myFlashFlag As Boolean = False
	Public Sub StartUIUpdateTimer()
		myControlUpdateTimer.Start()
	End Sub

	Public Sub StopUIUpdateTimer()
		myControlUpdateTimer.Stop()
	End Sub

	Private Sub HandleUpdateUIControlstimerTick()
		' Stopping before the refresh and restarting after it makes each 100 ms wait count from
		' the end of the previous refresh.
		StopUIUpdateTimer()
		UpdateUIControls()
		StartUIUpdateTimer()
	End Sub

	Public Sub UpdateUIControls()
		Dim RaiseClassLeaderChanged As Boolean = False

		' Toggles myFlashFlag on every tenth call: calls 1 to 9 only count, and the tenth resets
		' the counter to 0 and flips the flag.
		myFlashCounter += 1
		If myFlashCounter >= 10 Then
			myFlashCounter = 0
			myFlashFlag = Not myFlashFlag
		End If

		SyncLock myLockObject
			' AndAlso binds tighter than OrElse, so this reads network OR (replay AND not paused)
			' OR forced. In that case the corrected, extrapolated session time, time remaining and
			' time of day are sent. For example, a paused replay with no network and no forcing
			' falls through to the stored values.
			If IsNetworkConnected OrElse (IsReplayRunning AndAlso mySoftwareStatus <> eSoftwareStatus.Replay_Paused OrElse ForceExtrapolatedSessionTime) Then
				myUIUpdateManager.UpdateUIThreadItems(New SessionStatusUIUpdateMessage(
															SessionInfo.CurrentSessionID,
															SessionInfo.SessionName,
															SessionInfo.UserAppliedSessionName,
															SessionInfo.GetCorrectedSessionTime,
															SessionInfo.GreenTime,
															SessionInfo.YellowTime,
															SessionInfo.RedTime,
															SessionInfo.GetTrackStatus,
															SessionInfo.GetCorrectedTimeRemaining,
															SessionInfo.SecondsSinceLastTrackStatusChange,
															SessionInfo.SecondsSinceLastCarOnTrackMessage,
															SessionInfo.GetTimeOfDaySkewSeconds,
															SessionInfo.GetCorrectedTimeOfDay,
															myEventBlockEnabled,
															SessionInfo.LastYellowFlagStartTime,
															SessionInfo.LastYellowFlagEndTime,
															SessionInfo.NumberOfLapsRemaining,
															SessionInfo.UTCOffset,
															SessionInfo.GetSessionLength,
															SessionInfo.CurrentSessionType,
															SessionInfo.PitEntryLightStatus,
															SessionInfo.PitExitLightStatus,
															SessionInfo.SessionTimeOfDayMode,
															SessionInfo.SessionStartTime),
														  myFlashFlag,
														  myDataScoreboard.ListOfCars,
														  myDataScoreboard.CategoryList,
														  myTrackInformation,
														  myDataScoreboard,
														  StatsSettingsContainer
															)
			Else
				' Sends the raw stored SessionTime, TimeRemaining and TimeOfDay, so the clocks
				' stay frozen at their last received values.
				myUIUpdateManager.UpdateUIThreadItems(New SessionStatusUIUpdateMessage(
															SessionInfo.CurrentSessionID,
															SessionInfo.SessionName,
															SessionInfo.UserAppliedSessionName,
															SessionInfo.SessionTime,
															SessionInfo.GreenTime,
															SessionInfo.YellowTime,
															SessionInfo.RedTime,
															SessionInfo.GetTrackStatus,
															SessionInfo.TimeRemaining,
															SessionInfo.SecondsSinceLastTrackStatusChange,
															SessionInfo.SecondsSinceLastCarOnTrackMessage,
															SessionInfo.GetTimeOfDaySkewSeconds,
															SessionInfo.TimeOfDay,
															myEventBlockEnabled,
															SessionInfo.LastYellowFlagStartTime,
															SessionInfo.LastYellowFlagEndTime,
															SessionInfo.NumberOfLapsRemaining,
															SessionInfo.UTCOffset,
															SessionInfo.GetSessionLength,
															SessionInfo.CurrentSessionType,
															SessionInfo.PitEntryLightStatus,
															SessionInfo.PitExitLightStatus,
															SessionInfo.SessionTimeOfDayMode,
															SessionInfo.SessionStartTime),
														  myFlashFlag,
														  myDataScoreboard.ListOfCars,
														  myDataScoreboard.CategoryList,
														  myTrackInformation,
														  myDataScoreboard,
														  StatsSettingsContainer
															)
			End If

			' The flag is read and cleared inside the lock. The event is raised after the lock is
			' released, so handlers never run while myLockObject is held.
			If ClassLeaderChanged Then
				RaiseClassLeaderChanged = True
				ClassLeaderChanged = False
			End If
		End SyncLock

		If RaiseClassLeaderChanged Then
			RaiseEvent ClassLeaderChangedEvent()
		End If
	End Sub

	Public Sub StartScoreboardMessageProcessingThread()
		' This background thread only creates the timer and then ends. Being a background thread,
		' it does not keep the process alive.
		scoreboardThread = New Thread(AddressOf HandleStartScoreboardMessageProcessingThread)
		scoreboardThread.Name = "ScoreboardDataThread"
		scoreboardThread.IsBackground = True
		scoreboardThread.Start()
	End Sub

	Private Sub HandleStartScoreboardMessageProcessingThread()
		' A due time of 100 ms with period -1 fires once, so the callback runs only when re-armed
		' through Change.
		myScoreboardTimer = New Threading.Timer(AddressOf MessageProcessingMainLoop, Nothing, 100, -1)
	End Sub

	Private myScoreboardTimer As System.Threading.Timer
	Private myContinueScoreboardTimer As Boolean = True

	Private Sub StartScoreboardMessageProcessingTimer()
		' Re-arms only if the flag was cleared; calling this while it is still True does nothing.
		If myContinueScoreboardTimer <> True Then
			myContinueScoreboardTimer = True
			myScoreboardTimer.Change(100, -1)
		End If
	End Sub

	Public Sub StopScoreboardMessageProcessingThread()
		' Only clears the flag; the timer object itself is not changed or disposed here.
		myContinueScoreboardTimer = False
	End Sub

	Private myChampFilterString() As String
	Private myChampFilterBlockString() As String
	Private myIsChampFilterEnabled As Boolean
	''' <summary>
	''' Created in both constructors and exposed through TandSMessageReceiver.
	''' </summary>
	Private myCommunicationSharedMem As CommunicationInterfaceSharedMem

	Private myCommId As Guid
	Private myCommOptions As CommunicationInterfaceOptions
	Private myCommProtocol As ICommunicationInterface
	Private myCommThread As System.Threading.Thread
	Private myReplaySource As String = ""

	''' <summary>
	''' Single instance shared by the inbox, UI manager, SessionInfo and scoreboard built in the
	''' constructors.
	''' </summary>
	Private myDatabaseSharedMem As DatabaseSharedMem

	Private myDatabaseThread As System.Threading.Thread
	Private myDatabaseInterface As BaseDatabaseInterface
	Private myDatabaseInformation As DatabaseInformation

	''' <summary>
	''' Holds DATA_DISTRIBUTION_UI_ID after construction and is passed to DataScoreboard as its
	''' control id.
	''' </summary>
	Private myControlID As Guid

End Class
