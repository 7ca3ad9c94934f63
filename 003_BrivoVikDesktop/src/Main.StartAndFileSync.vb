Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.Json
Imports System.Xml.Serialization
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar.Metro
Imports DevComponents.DotNetBar.Metro.ColorTables
Imports DevExpress.Utils.Colors
Imports DevExpress.Utils.Layout
Imports BeldeVel.Core
Imports BeldeVel.Core.Logging
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.FileSyncing
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core
Imports BrivoVik.Core.Converters
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Interfaces
Imports BrivoVik.Core.Definitions.Interfaces.ProjectObjectManagers
Imports BrivoVik.Core.Definitions.Interfaces.WorksheetControlManagers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Exceptions
Imports BrivoVik.Core.ScoreboardColouringModes
Imports BrivoVik.Core.Sessions.Enums
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.Enums
Imports BrivoVik.Desktop.Definitions.Interfaces
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.ProjectFramework
Imports BrivoVik.StrategySimulation.Parameters
Imports BrivoVik.WinFormsControls.Graphing.ScatterPlot
Imports BrivoVik.WinFormsControls.Graphing.Statistics.Converters
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports Newtonsoft.Json
Partial Public Class Main
    Implements BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl
    Implements System.ComponentModel.INotifyPropertyChanged

#Region " Properties "

#End Region

#Region " Methods "

    ''' <summary>
    ''' Starts up the main form and keeps several local data folders in step with remote HTTP
    ''' folders. HandleSoftwareStart loads settings, builds the DataDistribution, registers
    ''' UI-update controls and enabled plugins, opens a project, restores a layout or workbook,
    ''' starts SyncAllRemoteFiles and then wires events and timers. Each sync runs
    ''' SyncAllRemoteFiles, then SyncFilesFromS3, then a BackgroundWorker running DoWork_SyncFiles,
    ''' and ends in RunWorkerCompleted_SyncFiles. Data passes between these steps in positional
    ''' object arrays, so their indices must stay aligned. The myIsRunningTrackSync and
    ''' myIsRunningNLSStopTimesSync flags are cleared only by the completion actions, and
    ''' myListOfWorkbooks needs at least one entry before a sync starts.
    ''' </summary>
    Private Shared Sub RunWorkerCompleted_SyncFiles(sender As Object, e As RunWorkerCompletedEventArgs)

        ' e.Result is the array built by DoWork_SyncFiles: 0 is the notification control, 1 is the
        ' sync result, 2 is the file-type description, 3 is the notify-if-no-updates flag and 4 is
        ' the completion action.
        Dim myResult As SyncAllFoldersResult = CType(e.Result(1), SyncAllFoldersResult)

        ' The failure alert does not stop the count alerts below. If Success is False, 0 files
        ' were downloaded and the notify flag is True, the user sees both the error alert and the
        ' "No ... were updated" alert.
        If Not myResult.Success Then
            DesktopAlert.Show(CStr("Error updating the " & e.Result(2) & "."), CType(10, eDesktopAlertColor), CType(2, eAlertPosition))
        End If

        ' The count alert needs a notification control in slot 0. Callers in this class pass
        ' myListOfWorkbooks(0). If 3 track files arrive, the text reads "3 track files updated.".
        If myResult.NumberOfFilesDownloaded > 0 AndAlso e.Result(0) IsNot Nothing Then
            DesktopAlert.Show(CStr(myResult.NumberOfFilesDownloaded & " " & e.Result(2) & " updated."), CType(9, eDesktopAlertColor), CType(2, eAlertPosition))
        ElseIf myResult.NumberOfFilesDownloaded = 0 AndAlso e.Result(3) Then
            DesktopAlert.Show(CStr("No " & e.Result(2) & " were updated."), CType(9, eDesktopAlertColor), CType(2, eAlertPosition))
        End If

        ' The completion action runs whatever the outcome. For the track and NLS syncs it
        ' re-enables file watchers and clears the running flag, so skipping it would block every
        ' later sync of that folder.
        Dim myCompletedAction As System.Action = CType(e.Result(4), System.Action)
        If myCompletedAction IsNot Nothing Then
            myCompletedAction.Invoke
        End If

    End Sub

    ''' <summary>
    ''' Runs on the BackgroundWorker thread. Argument is the six-element array from SyncFilesFromS3:
    ''' control, URL, target directory, description, notify flag and completion action.
    ''' </summary>
    Private Shared Sub DoWork_SyncFiles(sender As Object, e As DoWorkEventArgs)

        ' Blocking on .Result is tolerable here because the wait happens on the worker thread, not
        ' the UI thread. Argument 1 is the remote URL and argument 2 is the local target
        ' directory.
        Dim mySyncAllFoldersResult As SyncAllFoldersResult = New HttpFileSync(CStr(e.Argument(1)), CStr(e.Argument(2))).SyncAllFolders().Result

        ' The URL and target directory are dropped, and the sync result is put at index 1. The
        ' completed handler reads the slots by position, so this order and that handler must
        ' change together.
        e.Result = New Object() {e.Argument(0), mySyncAllFoldersResult, e.Argument(3), e.Argument(4),
                                 e.Argument(5)}

    End Sub

    ''' <summary>
    ''' Start-up sequence for the main form. Settings and the DataDistribution must exist before
    ''' plugins register with it. A project must be opened before a saved layout can be looked up.
    ''' At least one workbook must exist before the sync and the start-button code index
    ''' myListOfWorkbooks(0). Event handlers are attached last, once everything they touch is in
    ''' place.
    ''' </summary>
    Private Sub HandleSoftwareStart(aDictionaryOfKnownPlugins As Dictionary(Of Guid, PlugInInformation), aProjectPathToLoad As String)

        ' Makes legacy code-page encodings available through Encoding.GetEncoding. On .NET Core
        ' and later these are not available until this provider is registered.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

        InitialiseRaisingAverageGraphTypeModule()
        InitialiseStintGraphTypeModule()

        ' These entries record the option values the session starts with. Two of them reuse the
        ' same GUID.
        logger.InfoExt("{21F0241B-9A3B-4E20-83E2-00A1C5780BE3}", "Server mode: " & UserOptions.GetInstance.TimingAndScoringServerEnabled.ToString())

        logger.InfoExt("{94328876-4300-46A0-AA64-369D74D8B3A9}", "Race Finish Calculations: " & My.Settings.DisableRaceProjectCalculations.ToString())

        logger.InfoExt("{94328876-4300-46A0-AA64-369D74D8B3A9}", "Predicted Strategy Type: " & UserOptions.GetInstance.PredictedStrategyType.ToString())

        logger.InfoExt("{EA2198CB-4854-4965-A81E-E0D90021DD4D}", "Session Length: " & UserOptions.GetInstance.SessionLength.ToString())

        logger.InfoExt("{4027779A-9804-4FD1-8085-F753C1733FE3}", "Number Of Laps In Session: " & UserOptions.GetInstance.NumberOfLapsInSession.ToString())

        logger.InfoExt("{087D5FF5-DA23-4E97-90D4-70C1488C6468}", "Race Length Mode: " & UserOptions.GetInstance.RaceLengthMode.ToString())

        logger.InfoExt("{78CCB64C-0B89-458E-9D94-38F9705D56DE}", "Race Finish Mode: " & UserOptions.GetInstance.RaceFinishMode.ToString())

        logger.InfoExt("{9E9E1FC7-007F-4BCA-A112-31ED37E9C752}", "Pit Stop Length Mode: " & UserOptions.GetInstance.PitStopLengthMode.ToString())

        logger.InfoExt("{51189A63-FF3D-448E-882C-FB5F1B36DCAA}", "BrivoVik 64 bits: " & Environment.Is64BitProcess.ToString())

        ' Replays are kept in a "Replays" subfolder of the application data folder.
        ApiHelpers.ReplayRepoPath = Path.Combine(APP_DATA_FOLDER, "Replays")

        ' With no settings file, myStrategyParameters keeps whatever sets it already holds. The
        ' check below still guarantees an "ALL" set exists.
        If File.Exists(STRATEGY_TOOLS_SETTINGS_FILE_PATH) Then
            myStrategyParameters.Load(STRATEGY_TOOLS_SETTINGS_FILE_PATH)
        End If
        WinFormsControls.WinFormsControlsUserOptions.LoadSettings()

        ' An "ALL" parameter set is created with default values if none is present. Later loads
        ' keep the saved one because the name check then matches.
        If Not myStrategyParameters.StrategyToolsParameterSets.Any(Function(x) x.Name = "ALL") Then
            myStrategyParameters.StrategyToolsParameterSets.Add(New StrategyToolsParameterSet())
            myStrategyParameters.StrategyToolsParameterSets.Last.Name = "ALL"
        End If

        ' The projection settings convert user units into seconds. FixedStintLengthMinutes 45
        ' becomes 2700.0, and SessionLength 24 (hours) becomes 86400.0.
        ' GetUIUpdateInitializationMessages is passed as a delegate so DataDistribution can ask
        ' this form for its initial messages.
        myDataDistribution = New DataDistribution(False, myListOfAllCarDataItems, myRand, My.Settings.SortScoreboardAtSectors, UserOptions.GetInstance.TimingAndScoringServerEnabled, UserOptions.GetInstance.TimingAndScoringServerListeningPort,
                                                  New RaceProjectionSettingsContainer(Nothing, UserOptions.GetInstance.FixedStintLengthMinutes * 60.0, UserOptions.GetInstance.PredictedStrategyType,
                                                                                      Nothing, UserOptions.GetInstance.NumberOfLapsInSession, UserOptions.GetInstance.RaceLengthMode, UserOptions.GetInstance.SessionLength * 3600.0,
                                                                                      UserOptions.GetInstance.ExtraTime, UserOptions.GetInstance.CustomGTCStopTime, UserOptions.GetInstance.PitStopLengthMode, 1,
                                                                                      UserOptions.GetInstance.EnforcedNumberOfPitstops, UserOptions.GetInstance.EnforcedNumberOfPitstopsEnabled, My.Settings.DisableRaceProjectCalculations,
                                                                                      UserOptions.GetInstance.RaceFinishMode, Nothing, 1, 1, UserOptions.GetInstance().SecondsToAddPerLapOfFuelUsed, Nothing, 30, UserOptions.GetInstance.TimeForTyreAndDriverChange,
                                                                                      True,
                                                                                      UserOptions.GetInstance.RaceFinishTimeOfDay, UserOptions.GetInstance.UseTimeOfDayForTimedSession, UserOptions.GetInstance.ExtraLapAfterTimeCertain), AddressOf GetUIUpdateInitializationMessages,
                                                  False, False)

        ' The scatter-plot cache registers ahead of this form, so it is part of the
        ' DataDistribution's control set from the start.
        Dim myScatterPlotDataCache As New ScatterPlotDataCache()

        myDataDistribution.RegisterIUIUpdateControl(myScatterPlotDataCache)
        myDataDistribution.RegisterIUIUpdateControl(Me)

        myDataDistribution.UpdateFormulaEPower(UserOptions.GetInstance().FormulaEDefaultPower, UserOptions.GetInstance().FormulaEPowerMode)

        ' The tow analysis control is registered only when the option is on at start-up. Turning
        ' the option on later does not register it from here.
        If UserOptions.GetInstance().EnableTowCalculator Then
            Dim myTowAnalysisUIUpdateControl = New TowAnalysisUIUpdateControl()
            myDataDistribution.RegisterIUIUpdateControl(myTowAnalysisUIUpdateControl)
        End If

        ' Times the active track's ghost sectors from the crossings (ActivateTrack hands it them).
        myGhostSectorPlugIn = New GhostSectorPlugIn(myDataDistribution.UIUpdateManager, myDataDistribution.DbInbox, myDataDistribution.DatabaseSharedMem)
        myDataDistribution.RegisterIUIUpdateControl(myGhostSectorPlugIn)

        ' The moving-average window is stored straight into the shared stats container, while the
        ' other lap-count settings go through DataDistribution's update methods.
        With myDataDistribution.StatsSettingsContainer
            .MovingAverageLapsAfter = UserOptions.GetInstance.MovingAverageDefaultLapsAfter
            .MovingAverageLapsBefore = UserOptions.GetInstance.MovingAverageDefaultLapsBefore
        End With
        myDataDistribution.UpdateMovingLaptimeAverageNumberOfLaps(UserOptions.GetInstance.MovingLaptimeAverageWindowSize, UserOptions.GetInstance.MovingLaptimeAverageXBestLaps)
        myDataDistribution.UpdateXBestNumberOfLaps(UserOptions.GetInstance.XBestLapsQuantity)
        myDataDistribution.UpdatePercentForXPercentBestLaps(UserOptions.GetInstance.XPercentBestLapsPercentage)
        myDataDistribution.HandleUpdateDrivingTimeCalculationSettings(New DrivingTimeCalculationSettingsContainer With {.GTWCEPitStopRules = UserOptions.GetInstance.UseBlancpainDrivingTimeRules, .DrivingTimeStopsAtSessionDuration = UserOptions.GetInstance.DrivingTimeStopsAtSessionDuration})
        ' The units scheme is reduced to a speed unit: Imperial gives MPH and any other scheme
        ' gives KPH. Custom make or team colours are copied into a dictionary with each value
        ' converted by ToString.
        myDataDistribution.HandleUpdateOptionsSettingsContainer(New OptionsSettingsContainer With {.SpeedUnits = If(UserOptions.GetInstance.UnitsScheme = eUnitsScheme.Imperial, eSpeedUnits.MPH, eSpeedUnits.KPH),
                                                                                                   .ProjectedLapTimeCalculationMode = UserOptions.GetInstance.ProjectedLapTimeCalculationMode,
                                                                                                   .ForceCarsOnTrackAtSectors = UserOptions.GetInstance.ForceCarsOnTrackAtSectors,
                                                                                                   .CarMakesOrTeamsColours = UserOptions.GetInstance.CustomCarMakesOrTeamsColours.ToDictionary(Function(k) k.Key, Function(v) v.Value.ToString), .DefaultColouringMode = UserOptions.GetInstance.DefaultColouringMode})

        ' The dictionary is kept so later code can reach the plugins. Only entries with a non-null
        ' plugin and Enabled set are wired in below.
        myDictionaryOfKnownPlugins = aDictionaryOfKnownPlugins

        For Each myPlugInInfomation As PlugInInformation In myDictionaryOfKnownPlugins.Values
            If myPlugInInfomation.Plugin IsNot Nothing AndAlso myPlugInInfomation.Enabled Then

                ' Each enabled plugin adds its project-object and worksheet-control managers to
                ' the project factory, so its item types can be created and shown.
                myProjectFactory.AddIProjectObjectManager(myPlugInInfomation.Plugin.GetProjectObjectManager())
                myProjectFactory.AddIWorksheetControlManager(myPlugInInfomation.Plugin.GetWorksheetControlManager())

                ' A plugin may return Nothing when it has no background controls. That case is
                ' skipped rather than iterated.
                Dim myBackgroundUIUpdateControls As List(Of IUIUpdateControl) = myPlugInInfomation.Plugin.GetAllBackgroundUIUpdateControls()
                If myBackgroundUIUpdateControls IsNot Nothing Then
                    For Each myIUIUpdateControl As IUIUpdateControl In myBackgroundUIUpdateControls
                        myDataDistribution.RegisterIUIUpdateControl(myIUIUpdateControl)
                    Next
                End If

                ' The plugin gets delegates rather than objects. Each call to
                ' BrivoVikContextFactory runs GetDatabaseContext again, and OpenProjectObject
                ' routes through the tree's add-item form.
                myPlugInInfomation.Plugin.BrivoVikContextFactory = Function() GetDatabaseContext()
                myPlugInInfomation.Plugin.OpenProjectObject = Function(x) OpenItemFromTreeUsingAddNewItemToTreeForm(x)

                ' Only plugins that implement IDeleteProjectItemRequester can ask the host to
                ' delete project items, so the event is hooked only for them.
                If TypeOf myPlugInInfomation.Plugin Is IDeleteProjectItemRequester Then
                    AddHandler DirectCast(myPlugInInfomation.Plugin, IDeleteProjectItemRequester).RequestDeleteProjectItem, AddressOf HandlePluginRequestDeleteProjectItem
                End If
                ' LoadSuccessful only decides whether the plugin is logged. Managers, controls and
                ' delegates were already wired above either way.
                If myPlugInInfomation.Plugin.LoadSuccessful Then
                    logger.InfoExt("{8674B6C8-57A5-4D37-A5D2-CDB7DED53E16}", "Loaded plugin with ID = " & myPlugInInfomation.Plugin.PluginID.ToString() & ", Name = " & myPlugInInfomation.Plugin.Name & ", Version = " & myPlugInInfomation.Version)
                End If
            End If
        Next

        InitializeMRUProjectList()

        ' An explicit path passed at start-up wins. The most recent project from settings is
        ' opened only when no path was given, and nothing is opened when both are empty.
        If aProjectPathToLoad IsNot Nothing AndAlso aProjectPathToLoad <> "" Then
            OpenProject(aProjectPathToLoad)
        Else
            If My.Settings.MRU_ProjectPath <> "" Then
                OpenProject(My.Settings.MRU_ProjectPath)
            End If
        End If

        Me.IsRaceModeSelected = My.Settings.RaceMode
        Me.AutoRaceMode = My.Settings.AutoRaceMode

        ' A saved layout is restored only when the previous run ended with CleanShutdown set and a
        ' project is loaded. After a crash, the program starts with a fresh maximised workbook.
        If My.Settings.CleanShutdown AndAlso myProject IsNot Nothing Then
            ' A layout saved in the project is preferred, found by its project path and name. If
            ' the lookup fails or returns another type, a blank workbook is used instead of
            ' falling back to the persisted file.
            If My.Settings.LastLayoutProjectPath <> "" AndAlso My.Settings.LastLayoutName <> "" Then
                Dim myLayoutProjectObject As IProjectObject = myProject.GetObjectUsingProjectPath(My.Settings.LastLayoutProjectPath, My.Settings.LastLayoutName, GetType(LayoutProjectObject))
                If myLayoutProjectObject IsNot Nothing AndAlso TypeOf myLayoutProjectObject Is LayoutProjectObject Then
                    ApplyLayout(DirectCast(myLayoutProjectObject, LayoutProjectObject), True)
                Else
                    AddNewWorkbook(FormWindowState.Maximized)
                End If
            ElseIf IO.File.Exists(APP_DATA_FOLDER & "PersistLayout.lay") Then
                Dim myLayoutProjectObject = New LayoutProjectObject()
                If myLayoutProjectObject.Load(APP_DATA_FOLDER & "PersistLayout.lay") Then
                    ApplyLayout(myLayoutProjectObject, False)
                Else
                    AddNewWorkbook(FormWindowState.Maximized)
                End If
            Else
                AddNewWorkbook(FormWindowState.Maximized)
            End If
        Else
            AddNewWorkbook(FormWindowState.Maximized)
        End If

        ' The flag is cleared as soon as start-up has used it. The next start restores a layout
        ' only if something sets the flag back to True before then.
        My.Settings.CleanShutdown = False

        ' This guarantees myListOfWorkbooks(0) exists, for example if ApplyLayout produced no
        ' workbooks. SyncAllRemoteFiles and the start-button code below both index it.
        If myListOfWorkbooks.Count = 0 Then
            AddNewWorkbook(FormWindowState.Maximized)
        End If

        ' The start-up sync passes False, so "no updates" messages are suppressed. Errors and
        ' non-zero download counts are still shown.
        SyncAllRemoteFiles(False)

        ' With no project open, the first workbook's start menu is expanded so the user can open
        ' or create one.
        If myProject Is Nothing Then
            Dim myWorkbook As Workbook = myListOfWorkbooks(0)
            myWorkbook.Office2007StartButton1.Expanded = True
        End If

        AddHandler myDataDistribution.SessionInfo.AddNewSessionProjectItem, AddressOf HandleAddNewSessionProjectItem
        AddHandler myDataDistribution.SessionInfo.UpdateCurrentSessionProjectItem, AddressOf HandleUpdateCurrentSessionProjectItem

        AddHandler myDataDistribution.UpdateProgressOfBackgroundProcess, AddressOf HandleUpdateProgressOfBackgroundProcess
        AddHandler myDataDistribution.BackgroundProcessFinished, AddressOf HandleBackgroundProcessFinished

        AddHandler myDataDistribution.ClassLeaderChangedEvent, AddressOf HandleClassLeaderChanged

        AddHandler myDataDistribution.CommunicationDisconnected, AddressOf HandleComunicationDisconnected

        ' These user-option events keep DataDistribution's statistics settings in step when the
        ' options change after start-up.
        AddHandler UserOptions.GetInstance.UpdateXBestNumberOfLaps, AddressOf Me.UpdateXBestNumberOfLaps

        AddHandler UserOptions.GetInstance.UpdateXPercentBestNumberOfLapsPercentage, AddressOf Me.UpdatePercentForXPercentBestLaps

        AddHandler UserOptions.GetInstance.UpdateMovingLaptimeAverage, AddressOf Me.UpdateMovingLaptimeAverageNumberOfLaps

        AddHandler UserOptions.GetInstance.NewOptionsUIUpdateMessageRequired, AddressOf HandleOptionsUIUpdateRequired

        AddHandler UserOptions.GetInstance.NewTrackOptionsUIUpdateMessageRequired, AddressOf HandleTrackOptionsUIUpdateRequired

        AddHandler UserOptions.GetInstance.UserOptionChanged, AddressOf HandleUserOptionChanged

        AddHandler UserOptions.GetInstance.UpdateDrivingTimeCalculationSettings, AddressOf HandleUpdateDrivingTimeCalculationSettings

        AddHandler UserOptions.GetInstance.UpdateOptionsSettingsContainer, AddressOf HandleUpdateOptionsSettingsContainer

        AddHandler UserOptions.GetInstance.UpdateLapTimeAsSpeedSettings, AddressOf HandleLapTimeAsSpeedChanged

        AddHandler myDataDistribution.ReadSessionType, AddressOf Me.RefreshSessionType

        AddHandler myDataDistribution.ShowMessageBoxToUser, AddressOf Me.HandleShowMessageBoxToUser

        AddHandler myDataDistribution.AutoReportCreatedSuccessfully, AddressOf Me.HandleAutoReportSuccessful
        AddHandler myDataDistribution.AutoReportCreationFailed, AddressOf Me.HandleAutoReportFailed

        ' The flash timer ticks every 1000 ms, once a second.
        AddHandler myFlashTimer.Tick, AddressOf Me.HandleFlashTimerTick
        myFlashTimer.Interval = 1000
        myFlashTimer.Start()

        AddHandler mySaveProjectTimer.Tick, AddressOf Me.HandleSaveProjectTimer
        ' 600000 ms is 10 minutes between HandleSaveProjectTimer ticks.
        mySaveProjectTimer.Interval = 600000
        mySaveProjectTimer.Start()

    End Sub

    ''' <summary>
    ''' Each call asks BaseDatabaseInterface for a context in Analysis mode. Plugins reach this
    ''' through their BrivoVikContextFactory delegate.
    ''' </summary>
    Private Function GetDatabaseContext() As DAL.IBrivoVikContext
        Return BaseDatabaseInterface.GetDBContext(BrivoVikCoreGlobals.eSoftwareMode.Analysis)
    End Function

    ''' <summary> Synchronizes all the remote files. </summary>
    Public Sub SyncAllRemoteFiles(aNotifyIfNoUpdates As Boolean)

        ' The flag stops a second track sync from starting while one is still downloading. It is
        ' set here and cleared only in the completion action below.
        If Not myIsRunningTrackSync Then

            myIsRunningTrackSync = True

            ' Watchers on every track tree are paused so the trees do not react to each file
            ' written during the download.
            For Each myTrackContourSelectionTree As TrackContourSelectionTree In TrackContourSelectionTree.SharedListOfAllTrackContourSelectionTrees
                myTrackContourSelectionTree.DisableFileWatchers()
            Next

            ' The completion action re-enables the watchers, re-reads each tree's file list to
            ' pick up the new files and then releases the flag. It also runs after a
            ' directory-creation failure in SyncFilesFromS3.
            SyncFilesFromS3(myListOfWorkbooks(0), "http://downloads.trackdata.example/TrackMaps2018", PROGRAM_DATA_FOLDER.TrimEnd() & "Default Track Maps\", "track files", aNotifyIfNoUpdates, Sub()
                                                                                                                                                                                            For Each myTrackContourSelectionTree As TrackContourSelectionTree In TrackContourSelectionTree.SharedListOfAllTrackContourSelectionTrees
                                                                                                                                                                                                myTrackContourSelectionTree.ReenableFileWatchers
                                                                                                                                                                                                myTrackContourSelectionTree.GetFileList
                                                                                                                                                                                            Next
                                                                                                                                                                                            myIsRunningTrackSync = False
                                                                                                                                                                                        End Sub)
        End If

        ' The NLS stop-time sync has its own flag, so it can run at the same time as the track
        ' sync but not overlap itself.
        If Not myIsRunningNLSStopTimesSync Then

            myIsRunningNLSStopTimesSync = True

            For Each myNLSStopTimeSelectionTree As NLSStopTimeSelectionTree In NLSStopTimeSelectionTree.SharedListOfAllNLSStopTimeSelectionTrees
                myNLSStopTimeSelectionTree.DisableFileWatchers()
            Next

            SyncFilesFromS3(myListOfWorkbooks(0), "http://downloads.trackdata.example/NLSStopTimes", PROGRAM_DATA_FOLDER.TrimEnd() & "Default NLS Stop Times\", "NLS stop time files", aNotifyIfNoUpdates, Sub()
                                                                                                                                                                                                 For Each myNLSStopTimeSelectionTree As NLSStopTimeSelectionTree In NLSStopTimeSelectionTree.SharedListOfAllNLSStopTimeSelectionTrees
                                                                                                                                                                                                     myNLSStopTimeSelectionTree.ReenableFileWatchers
                                                                                                                                                                                                     myNLSStopTimeSelectionTree.GetFileList
                                                                                                                                                                                                 Next
                                                                                                                                                                                                 myIsRunningNLSStopTimesSync = False
                                                                                                                                                                                             End Sub)
        End If

        ' The report-definition syncs have no running flag and no completion action. Each call
        ' starts another worker even if an earlier one is still running.
        SyncFilesFromS3(myListOfWorkbooks(0), "http://downloads.trackdata.example/ReportDefinitions2018/Structures", PROGRAM_DATA_FOLDER & "Default Report Definitions\Structures", "report structure files", aNotifyIfNoUpdates, Nothing)

        SyncFilesFromS3(myListOfWorkbooks(0), "http://downloads.trackdata.example/ReportDefinitions2018/Templates", PROGRAM_DATA_FOLDER & "Default Report Definitions\Templates", "report template files", aNotifyIfNoUpdates, Nothing)

    End Sub

    ''' <summary>
    ''' Makes sure the target folder exists, then hands the download to a new BackgroundWorker. The
    ''' six-element argument array must keep the order that DoWork_SyncFiles reads.
    ''' </summary>
    Private Sub SyncFilesFromS3(aControlToShowNotification As Control, aURL As String, aTargetDir As String, aFileTypeDescription As String, aNotifyIfNoUpdates As Boolean, completedAction As System.Action)

        Try
            ' If the folder cannot be created, the user is alerted and the completion action still
            ' runs, so the caller's running flag is cleared and watchers come back. No worker is
            ' started.
            If Not Directory.Exists(aTargetDir) Then
                Directory.CreateDirectory(aTargetDir)
            End If
        Catch ex As Exception
            DesktopAlert.Show("Error updating the " & aFileTypeDescription & ".", CType(10, eDesktopAlertColor), CType(2, eAlertPosition))
            If completedAction IsNot Nothing Then
                completedAction.Invoke()
            End If
            Exit Sub
        End Try

        ' Each call gets its own worker, so several folders can download at once. The completed
        ' handler runs where BackgroundWorker raises RunWorkerCompleted, which for a call made on
        ' the WinForms UI thread is that thread.
        Dim myBackgroundWorker As New BackgroundWorker
        AddHandler myBackgroundWorker.DoWork, AddressOf DoWork_SyncFiles
        AddHandler myBackgroundWorker.RunWorkerCompleted, AddressOf RunWorkerCompleted_SyncFiles
        myBackgroundWorker.RunWorkerAsync(New Object() {aControlToShowNotification, aURL, aTargetDir, aFileTypeDescription, aNotifyIfNoUpdates, completedAction})

    End Sub

#End Region

End Class
