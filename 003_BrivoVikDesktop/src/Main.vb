' Holds the main window's state and bindable properties: open workbooks, project item lists,
' replay flags, race timing counters, status strings, timers and browser controls. Network,
' replay, database and race-mode state is read straight from myDataDistribution, with no null
' check, so those properties depend on it having been assigned first. Property setters notify
' through two channels: RaisePropertyChanged with a GlobalUICommands key, and the
' INotifyPropertyChanged event, though some setters use only the first. The constructor creates
' the browser list and NLS stop-time tree, wires the timer and event handlers, and calls
' HandleSoftwareStart last. When a stop-times file is picked in the tree, its event leads to
' LoadNLSStopTimesDefinition, which deserializes the JSON and hands the result to
' UpdateNLSPitStopTimes.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Extensions
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.ProjectFramework
Imports BrivoVik.StrategySimulation.Parameters
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Filtering
Imports Newtonsoft.Json
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports MessageBox = System.Windows.Forms.MessageBox
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class Main
    Implements IUIUpdateControl
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Shared by every instance; LoadNLSStopTimesDefinition uses it to log JSON read failures under
    ''' a fixed identifier string.
    ''' </summary>
    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    Public Shared ProjectVersion As Integer = 3

#Region "Members"
    Private myListOfWorkbooks As New BindingList(Of Workbook)
    Private myMainTree As AdvTree
    Private myDictionaryOfKnownPlugins As Dictionary(Of Guid, PlugInInformation)
    Private myDataDistribution As DataDistribution

    ''' <summary>
    ''' Initial text that SoftwareStatusString returns until its setter is given a different value.
    ''' </summary>
    Private mySoftwareStatusString As String = "Not connected to a network; No replay loaded; No database loaded"
    Private myNetowrkStatusString As String = ""
    Private myReplayStatusString As String = ""
    Private myDatabaseStatusString As String = ""
    Private myRaceStatusString As String = "No session running"
    ''' <summary>
    ''' The first folder is joined without adding a backslash, so it relies on PROGRAM_DATA_FOLDER
    ''' already ending in one, while the second adds its own separator.
    ''' </summary>
    Private myReportStructureFileManager As New ReportStructureFileManager(New String() {Globals.PROGRAM_DATA_FOLDER & "Default Report Definitions\Structures", Global.BrivoVik.Core.Globals.MY_DOCUMENTS_FOLDER & "\Report Definitions\Structures"})

    Private myListOfSessionProjectItems As New BindingListWithRemove(Of SessionProjectItem)
    Private myListOfCarProjectItems As New List(Of CarProjectItem)
    Private myListOfAllCarDataItems As New List(Of CarDataItem)
    Private myListOfTyreManufacturers As New List(Of TyreManufacturerItem)
    Private myListOfCategoryProjectItems As New BindingList(Of CategoryProjectItem)

    ''' <summary>
    ''' These four flags are combined by ReplayPlayEnabled and ReplayPauseEnabled to decide which
    ''' replay buttons are usable.
    ''' </summary>
    Private myReplayInitialised As Boolean = False
    Private myReplayFinished As Boolean = False
    Private myReplayPlaying As Boolean = False
    Private myReplayPaused As Boolean = False

    Private myRand As New Random

    ''' <summary>
    ''' Read once at field initialization, so a later reassignment of MainModule.FORM_FOR_INVOKE is
    ''' not seen through this field.
    ''' </summary>
    Private myInvokeForm As Form = MainModule.FORM_FOR_INVOKE

    Private myWorkbookCloseTimer As New Timer
    Private myFlashTimer As New Timer
    Private mySaveProjectTimer As New Timer
    Private myCurrentSessionName As String = ""
    Private myAutoReplayExportForm As AutoReplayExportForm

    Private myNumberOfLapsCompletedByLeader As Integer = 0
    ''' <summary>
    ''' Both values are read from the UserOptions instance when Main is built; later option changes
    ''' do not update these fields.
    ''' </summary>
    Private myTotalNumberOfLaps As Integer = UserOptions.GetInstance.NumberOfLapsInSession
    Private myRequestedRaceEndMode As Core.Definitions.UIUpdate.Implementations.Messages.eRaceLengthMode = UserOptions.GetInstance.RaceLengthMode
    Private myTimeCertainSetByTimingFeed As Boolean = False

    Private myTotalExtraTimeBeforeCurrentYellow As Double = 0.0
    Private myTotalExtraTimeCurrentYellow As Double = 0.0
    Private myTimeElapsed As Double = 0.0

    Private myNLSPitStopTimesDefinition As NLSPitStopTimesDefinition = Nothing


    Private myStrategyParameters As New StrategyToolsParameters
    Private myReplays As ReplaysResult

    Private myLastConnectionOption As CommunicationInterfaceOptions = Nothing
    Private _HTMLScrapeBrowserControl As BrowserControl
    Private _CDPBrowserControl As List(Of BrowserControl)
    Private Const MINIMUM_SOFTWARE_VERSION_OF_PROJECT As String = "0.4.800"
    Private _NLSStopTimesSelectionTree As NLSStopTimeSelectionTree
    Private _CurrentLayout As LayoutProjectObject

    Private myIsRunningTrackSync As Boolean = False
    Private myIsRunningNLSStopTimesSync As Boolean = False
    Private myListOfWorksheetObjects As New List(Of IWorksheetControl)
    Private myProject As Project
    ''' <summary>
    ''' Field initializers run before the constructor body, so the factory receives a Main whose
    ''' CDPBrowserControl and NLSStopTimesSelectionTree are still Nothing.
    ''' </summary>
    Private myProjectFactory As New ProjectFactory(Me)
    Private myListOfMRUProjects As New BindingList(Of MRUProjectItem)
    ''' <summary>
    ''' The warning level is three quarters of the maximum (3,000,000,000 against 4,000,000,000).
    ''' </summary>
    Private Const DATABASE_SIZE_WARN As ULong = 3000000000UL
    Private Const DATABASE_SIZE_MAX As ULong = 4000000000UL
    Private myProgressDialog As ProgressDialog
    Private myCurrentDatabaseProjectNode As Node
    Private myWorkbookCloseTimerActive As Boolean = False
    Private myIsLoadingLayout As Boolean = False
    Private Const MAXIMIZED_WINDOW_THRESHOLD As Integer = 12
    Private isExitApplication As Boolean = False
    Private myListOfGlobalFilters As New List(Of FilterObject)
    Private myListOfFilterableControls As New List(Of IFilterableControl)
    Private myListOfFilterAppliableControls As New List(Of IFilterAppliableControl)
    Private isFullScreen As Boolean = False
#End Region

#Region "Native Methods"
    ''' <summary>
    ''' Win32 call returning the handle of the window that currently has the clipboard open, or zero
    ''' when no window has it open.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetOpenClipboardWindow")>
    Private Shared Function GetOpenClipboardWindow() As IntPtr
    End Function

    ''' <summary>
    ''' Win32 call copying at most nMaxCount - 1 characters of the window title into lpString plus a
    ''' terminator, and returning the number of characters copied.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowText")>
    Private Shared Function GetWindowText(hWnd As IntPtr, lpString As StringBuilder, nMaxCount As Integer) As Integer
    End Function

    ''' <summary>
    ''' Win32 call returning the active window attached to the calling thread's message queue, or
    ''' zero if there is none.
    ''' </summary>
    Private Declare Function GetActiveWindow Lib "user32" () As IntPtr
#End Region

#Region "Events"
    Public Event LockUI As LockUIEventHandler
    Public Event UnlockUI As UnlockUIEventHandler
#End Region

#Region "Properties"
    ''' <summary>
    ''' Equals here is the shared Object.Equals, so Nothing on either side is handled; this setter
    ''' notifies only through the GlobalUICommands key and raises no INotifyPropertyChanged event.
    ''' </summary>
    Public Property HTMLScrapeBrowserControl As BrowserControl
        Get
            Return _HTMLScrapeBrowserControl
        End Get
        Set(aNewValue As BrowserControl)
            If Equals(_HTMLScrapeBrowserControl, aNewValue) Then Return
            _HTMLScrapeBrowserControl = aNewValue
            RaisePropertyChanged(GlobalUICommands.HTMLScrapeBrowserControl)
        End Set
    End Property

    Public Property CDPBrowserControl As List(Of BrowserControl)
        Get
            Return _CDPBrowserControl
        End Get
        Set(aNewValue As List(Of BrowserControl))
            If Equals(_CDPBrowserControl, aNewValue) Then Return
            _CDPBrowserControl = aNewValue
            RaisePropertyChanged(GlobalUICommands.CDPBrowserControl)
        End Set
    End Property

    Public Property NLSStopTimesSelectionTree As NLSStopTimeSelectionTree
        Get
            Return _NLSStopTimesSelectionTree
        End Get
        Set(aNewValue As NLSStopTimeSelectionTree)
            If Equals(_NLSStopTimesSelectionTree, aNewValue) Then Return
            _NLSStopTimesSelectionTree = aNewValue
            RaisePropertyChanged(GlobalUICommands.NLSStopTimesSelectionTree)
        End Set
    End Property

    ''' <summary>
    ''' Four notifications are raised because IsLayoutLoaded, EnableSaveRefreshLayout and
    ''' CurrentLayoutName are all derived from this value.
    ''' </summary>
    Public Property CurrentLayout As LayoutProjectObject
        Get
            Return _CurrentLayout
        End Get
        Set(aNewValue As LayoutProjectObject)
            If Equals(_CurrentLayout, aNewValue) Then Return
            _CurrentLayout = aNewValue
            RaisePropertyChanged(GlobalUICommands.IsLayoutLoaded)
            RaisePropertyChanged(GlobalUICommands.EnableSaveRefreshLayout)
            RaisePropertyChanged(GlobalUICommands.CurrentLayoutName)
            RaisePropertyChanged(GlobalUICommands.CurrentLayout)
        End Set
    End Property

    Public ReadOnly Property DictionaryOfKnownPlugins As Dictionary(Of Guid, PlugInInformation)
        Get
            Return myDictionaryOfKnownPlugins
        End Get
    End Property

    Public ReadOnly Property IsLayoutLoaded As Boolean
        Get
            Return Me.CurrentLayout IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property EnableSaveRefreshLayout As Boolean
        Get
            Return Me.CurrentLayout IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ListOfWorkbooks As BindingList(Of Workbook)
        Get
            Return myListOfWorkbooks
        End Get
    End Property

    Public Property SoftwareStatusString As String
        Get
            Return mySoftwareStatusString
        End Get
        Set(value As String)
            ' The ordinal check catches identical values, but the VB <> below treats Nothing as an
            ' empty string: with the field "" and value Nothing, the first test fails, Nothing <>
            ' "" is False, and the value is not stored.
            If String.Equals(mySoftwareStatusString, value, StringComparison.Ordinal) Then Exit Property
            If value <> mySoftwareStatusString Then
                mySoftwareStatusString = value
                ' Notifies through the GlobalUICommands key and then through
                ' INotifyPropertyChanged, so listeners on either channel see the change.
                RaisePropertyChanged(GlobalUICommands.SoftwareStatusString)

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SoftwareStatusString)))
            End If
        End Set
    End Property

    Public Property RaceStatusString As String
        Get
            Return myRaceStatusString
        End Get
        Set(value As String)
            If String.Equals(myRaceStatusString, value, StringComparison.Ordinal) Then Exit Property
            ' Same two-step comparison as SoftwareStatusString, so swapping Nothing for "" or ""
            ' for Nothing is ignored.
            If value <> myRaceStatusString Then
                myRaceStatusString = value
                RaisePropertyChanged(GlobalUICommands.RaceStatusString)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(RaceStatusString)))

            End If
        End Set
    End Property

    Public ReadOnly Property ReplayPlayEnabled As Boolean
        Get
            ' True only when the replay is initialised, paused, not playing, not finished and a
            ' project is loaded; for example, initialised and paused but with myReplayPlaying
            ' still True gives False.
            Return Not myReplayFinished And myReplayInitialised And myReplayPaused And Not myReplayPlaying And Me.myProject IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ReplayPauseEnabled As Boolean
        Get
            ' Mirror of ReplayPlayEnabled: requires the replay to be playing and not paused, plus
            ' the same initialised, unfinished and project-loaded conditions.
            Return Not myReplayFinished And myReplayInitialised And Not myReplayPaused And myReplayPlaying And Me.myProject IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ReplayStopEnabled As Boolean
        Get
            Return Me.myProject IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ReplayRestartEnabled As Boolean
        Get
            Return Me.myProject IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ProjectLoaded As Boolean
        Get
            Return Me.myProject IsNot Nothing
        End Get
    End Property

    Private myConnectButtonEnabled As Boolean = True
    Public Property ConnectButtonEnabled As Boolean
        Get
            ' A stored True still reads as False while no project is loaded, which is why
            ' HandleMePropertyChanged re-announces this property when ProjectLoaded changes.
            Return Me.ProjectLoaded AndAlso myConnectButtonEnabled
        End Get
        Set(value As Boolean)
            ' Change detection compares the stored flag, not the getter's combined result, so
            ' setting True with no project still raises notifications.
            If Me.myConnectButtonEnabled = value Then Exit Property
            Me.myConnectButtonEnabled = value
            RaisePropertyChanged(GlobalUICommands.ConnectButtonEnabled)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ConnectButtonEnabled)))

        End Set
    End Property


    Public ReadOnly Property IsNetworkConnected As Boolean
        Get
            ' Forwards to myDataDistribution without a null check; IsReplayRunning and
            ' IsDatabaseConnected below do the same.
            Return myDataDistribution.IsNetworkConnected
        End Get
    End Property

    Public ReadOnly Property IsReplayRunning As Boolean
        Get
            Return myDataDistribution.IsReplayRunning
        End Get
    End Property

    Public ReadOnly Property IsDatabaseConnected As Boolean
        Get
            Return myDataDistribution.IsDatabaseConnected
        End Get
    End Property

    Public ReadOnly Property CurrentLayoutName As String
        Get
            If Me.CurrentLayout Is Nothing Then
                ' Placeholder name shown when no layout is loaded.
                Return "<None>"
            Else
                Return Me.CurrentLayout.Name
            End If

        End Get
    End Property

    Public Property AutoRaceMode As Boolean
        Get
            Return myDataDistribution.RaceModeAuto
        End Get
        Set(value As Boolean)
            ' Only a real change writes through and raises the INotifyPropertyChanged events;
            ' switching to True also calls SetBackToAutoRaceMode.
            If value <> myDataDistribution.RaceModeAuto Then
                myDataDistribution.RaceModeAuto = value
                If value = True Then
                    myDataDistribution.SetBackToAutoRaceMode()
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AutoRaceMode"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ManualRaceMode"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsRaceModeSelected)))
            End If
            ' These two GlobalUICommands notifications run on every set, even when the value did
            ' not change.
            RaisePropertyChanged(GlobalUICommands.ManualRaceMode)
            RaisePropertyChanged(GlobalUICommands.AutoRaceMode)
        End Set
    End Property

    ''' <summary>
    ''' Has no setter of its own; its change events are raised from the AutoRaceMode setter.
    ''' </summary>
    Public ReadOnly Property ManualRaceMode As Boolean
        Get
            Return Not Me.AutoRaceMode
        End Get
    End Property

    Public Property IsRaceModeSelected As Boolean
        Get
            Return myDataDistribution.IsRaceModeSelected
        End Get
        Set(value As Boolean)
            ' Writes straight to myDataDistribution and notifies only through the GlobalUICommands
            ' key, with no INotifyPropertyChanged event.
            If Me.IsRaceModeSelected = value Then Exit Property

            myDataDistribution.IsRaceModeSelected = value
            RaisePropertyChanged(GlobalUICommands.IsRaceModeSelected)
        End Set
    End Property

    Public ReadOnly Property ListOfCarProjectItems As List(Of CarProjectItem)
        Get
            Return myListOfCarProjectItems
        End Get
    End Property

    Public ReadOnly Property ListOfCategories As BindingList(Of CategoryProjectItem)
        Get
            Return myListOfCategoryProjectItems
        End Get
    End Property

    Public ReadOnly Property ListOfTyreManufacturers As List(Of TyreManufacturerItem)
        Get
            Return myListOfTyreManufacturers
        End Get
    End Property

    Public ReadOnly Property ListOfMRUProjects As BindingList(Of MRUProjectItem)
        Get
            Return myListOfMRUProjects
        End Get
    End Property

    Public ReadOnly Property ATrackIsActive As Boolean
        Get
            ' Reads myActiveTrackProjectItem, which is declared further down in the Timing Users
            ' Interface region.
            Return myActiveTrackProjectItem IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property UIUpdateManager As UIUpdateMessageManager
        Get
            Return myDataDistribution.UIUpdateManager
        End Get
    End Property

    Friend ReadOnly Property DataDistribution As DataDistribution
        Get
            Return myDataDistribution
        End Get
    End Property

#End Region

#Region "Software Initialization"

    ''' <summary>
    ''' The browser list and tree are created first so the tree exists before its selection event is
    ''' subscribed; HandleSoftwareStart runs only after every handler here is wired.
    ''' </summary>
    Public Sub New(aDictionaryOfKnownPlugins As Dictionary(Of Guid, PlugInInformation), aProjectPathToLoad As String)
        CDPBrowserControl = New List(Of BrowserControl)
        NLSStopTimesSelectionTree = New NLSStopTimeSelectionTree
        ReinitializationFlag = False

        ' 15000 ms, so WorkbookCloseTimerExpired fires every 15 seconds while the timer is
        ' enabled.
        myWorkbookCloseTimer.Interval = 15000
        AddHandler myWorkbookCloseTimer.Tick, AddressOf WorkbookCloseTimerExpired
        ' Main listens to its own PropertyChanged event so HandleMePropertyChanged can re-announce
        ' properties that depend on others.
        AddHandler PropertyChanged, AddressOf HandleMePropertyChanged

        ' Tree selections arrive with setTreeSelection False, so the chosen path is not pushed
        ' back into the tree it came from.
        AddHandler NLSStopTimesSelectionTree.SelectedNSLStopTimeChanged, AddressOf HandleSelectedNLSPitStopChanged

        HandleSoftwareStart(aDictionaryOfKnownPlugins, aProjectPathToLoad)
    End Sub

    Private Sub HandleSelectedNLSPitStopChanged(sender As NLSStopTimeSelectionTree, aNLSStopTimesFilePath As String)
        LoadNLSStopTimesDefinition(aNLSStopTimesFilePath, False)
    End Sub

    ''' <summary>
    ''' An empty or missing path clears the definition by passing Nothing. If reading or
    ''' deserializing throws, the error is logged and UpdateNLSPitStopTimes is not called, so the
    ''' previous definition stays in place.
    ''' </summary>
    Private Sub LoadNLSStopTimesDefinition(filePath As String, setTreeSelection As Boolean)
        ' The tree is updated before the file check, so it shows the requested path even when that
        ' file does not exist.
        If setTreeSelection Then NLSStopTimesSelectionTree.SetSelectedTimes(filePath)

        If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then
            Me.UpdateNLSPitStopTimes(Nothing)
            Exit Sub
        End If

        Try
            ' For an empty file or JSON content of null, DeserializeObject returns Nothing, so the
            ' FilePath assignment throws and the Catch below logs it.
            Dim myTimeDefinitions = JsonConvert.DeserializeObject(Of NLSPitStopTimesDefinition)(File.ReadAllText(filePath))
            ' Set after deserialization, so it overrides any FilePath value stored in the JSON.
            myTimeDefinitions.FilePath = filePath
            Me.UpdateNLSPitStopTimes(myTimeDefinitions)
        Catch ex As Exception
            logger.Error(ex, "{57920748-92C0-4271-91AB-8B132E4B6AB3}", "Error reading NLS times file.")
        End Try
    End Sub

    Private Sub HandleMePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' ConnectButtonEnabled's getter depends on ProjectLoaded, so a ProjectLoaded change is
        ' re-raised under that name.
        If e.PropertyName = NameOf(ProjectLoaded) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ConnectButtonEnabled)))
        End If
    End Sub

#End Region

#Region "Timing Users Interface"
    ''' <summary>
    ''' Returns either an empty list (no active track) or a single track-options message addressed
    ''' from ControlID to targetControlId.
    ''' </summary>
    Private Function GetUIUpdateInitializationMessages(targetControlId As Guid) As List(Of IUIUpdateMessage)
        Dim myMessages As New List(Of IUIUpdateMessage)

        Dim ActiveTrack As TrackProjectItem = Me.GetActiveTrack()
        If ActiveTrack IsNot Nothing Then myMessages.Add(ActiveTrack.GetTrackOptionsUIUpdateMessage(ControlID, targetControlId))

        Return myMessages
    End Function

    Private myListOfMessagesForBroadcast As New List(Of IUIUpdateMessage)

    Private myActiveTrackProjectItem As TrackProjectItem
    Private myGhostSectorPlugIn As GhostSectorPlugIn
    ''' <summary>
    ''' The new project's wizard: each step advances when the user does it.
    ''' </summary>
    Private myNewProjectWizard As NewProjectWelcomeScreen

    Private myFullTrackData As FullTrackMapRawDataContainer
    Private myFullTrackDefinition As TrackMapDefinition

    Private myFlashFlag As Boolean = True
    Private myIsSaveRequired As Boolean = False

    ''' <summary>
    ''' Generated once per instance, so each Main has its own identifier.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Initial states before any status messages arrive: track Green, software Idle and
    ''' NotConnected.
    ''' </summary>
    Private myCurrentTrackStatus As eTrackStatus = eTrackStatus.Green
    Private myLastSoftwareStateMessage As SoftwareStatusUIUpdateMessage
    Private myCurrentSoftwareState As eSoftwareState = eSoftwareState.Idle
    Private myCurrentSoftwareStatus As eSoftwareStatus = eSoftwareStatus.NotConnected
    ''' <summary>
    ''' Created once per instance and kept in this field.
    ''' </summary>
    Private myCurrentBulkMessage As New BulkRefreshDataUIUpdateMessage

#End Region
End Class
