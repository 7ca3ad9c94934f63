Imports System.ComponentModel
Imports DevComponents.DotNetBar
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.WinFormsControls.Filtering

''' <summary>
''' The workbook's side that calls Main: created by Main with its list of workbooks, plug-ins and
''' global filters, the ribbon commands for Main's entry points, the tree's double click, the
''' replay buttons and the new worksheets and project items of the worksheets and plug-ins.
''' </summary>
Partial Public Class Workbook

    ''' <summary>
    ''' The Main this workbook was created with. Every ribbon command, replay button and tree double
    ''' click is handed on to it, and it stays Nothing when only the parameterless constructor runs.
    ''' </summary>
    Private myMain As Main
    ''' <summary>
    ''' Holds the same BindingList instance that Main passed in, by reference, so workbooks that
    ''' Main adds or removes show up here.
    ''' </summary>
    Private myListOfWorkbooks As BindingList(Of Workbook)
    Private myRand As Random
    ''' <summary>
    ''' The whole list is kept, but only plug-ins that are loaded and enabled get their events wired
    ''' in the constructor.
    ''' </summary>
    Private myListOfPlugins As List(Of PlugInInformation)

    Public Sub New(aMain As Main, aWorkbookName As String, aListOfWorkbooks As BindingList(Of Workbook), aWindowState As FormWindowState, aRand As Random, aListOfPlugins As List(Of PlugInInformation), aListOfGlobalFilters As List(Of FilterObject))
        ' Must be the first statement, because Visual Basic allows a call to another constructor
        ' only there. The fields below are set after it.
        Me.New()
        myMain = aMain
        myListOfWorkbooks = aListOfWorkbooks
        myRand = aRand
        myListOfPlugins = aListOfPlugins
        WindowState = aWindowState

        ' The dock control gets Main's GetNewControl as a delegate, so it can ask Main for new
        ' controls without holding Main itself.
        myWorkbookDockControl = New WorkbookDockControl(aWorkbookName, aListOfGlobalFilters, AddressOf aMain.GetNewControl, Me) With {.Dock = DockStyle.Fill}
        Controls.Add(myWorkbookDockControl)
        ' WinForms docks controls in reverse z-order. Bringing the Fill control to the front makes
        ' it dock last, so it takes only the space the other docked controls leave.
        myWorkbookDockControl.BringToFront()
        AddHandler myWorkbookDockControl.DotNetBarManager1.DockTabChange, AddressOf HandleDockTabChange
        WorkbookName = aWorkbookName

        ' Must run after myMain is set: AddBar reads myMain.ProjectLoaded and subscribes to
        ' myMain.PropertyChanged, and every command lambda calls into myMain.
        BuildRibbon()

        ' The plug-ins' new worksheets and project items go to the workbook they name.
        For Each myPlugInInformation As PlugInInformation In myListOfPlugins
            ' A plug-in entry with no Plugin object, or one switched off, gets no handlers. Its
            ' new worksheets and project items then never reach this workbook.
            If myPlugInInformation.Plugin IsNot Nothing AndAlso myPlugInInformation.Enabled Then
                ' Each workbook subscribes to every enabled plug-in, so one raised event reaches
                ' all workbooks. The handlers below filter so that only one of them acts.
                AddHandler myPlugInInformation.Plugin.AddNewWorksheet, AddressOf HandlePlugInAddNewWorksheet
                AddHandler myPlugInInformation.Plugin.AddNewProjectItem, AddressOf HandlePlugInAddNewProjectItem
            End If
        Next
    End Sub

    Public ReadOnly Property Main As Main
        Get
            Return myMain
        End Get
    End Property

#Region "Ribbon commands"

    ''' <summary>
    ''' The ribbon commands call Main's entry points; the project commands sit behind the File
    ''' button (Office2007StartButton1), the rest on one tab per task. Every tab but the first is
    ''' enabled only while a project is loaded.
    ''' </summary>
    Private Sub BuildRibbon()
        ' Tabs appear in the order they are created here: File, Timing, Project Items, Displays,
        ' Layouts and Reports.
        Dim myFileTab As RibbonTabItem = RibbonControl1.CreateRibbonTab("File", "FileTab")
        ' The Project bar is created with aNeedsProject False, so it stays enabled and New and
        ' Open work before any project is loaded.
        Dim myProjectBar As RibbonBar = AddBar(myFileTab, "Project", False)
        myProjectBar.Items.Add(Office2007StartButton1)
        ' The start button is added straight to the bar's items rather than through AddCommand, so
        ' its width share is added here by hand: the same text width plus 16 pixels.
        myProjectBar.Width += TextRenderer.MeasureText(Office2007StartButton1.Text, myProjectBar.Font).Width + 16
        ' These calls use the ButtonItem overload, which puts each command in the start button's
        ' drop-down and leaves the bar width alone.
        AddCommand(Office2007StartButton1, "New Project", Sub() myMain.CreateNewProject())
        AddCommand(Office2007StartButton1, "Open Project", Sub() myMain.OpenProject())
        AddCommand(Office2007StartButton1, "Save Project", Sub() myMain.SaveProjectAndAll())
        AddCommand(Office2007StartButton1, "Close Project", Sub() myMain.SaveAndCloseProject())
        AddCommand(Office2007StartButton1, "Save Project As Template", Sub() myMain.SaveCurrentProjectAsTemplate())
        AddCommand(Office2007StartButton1, "Exit", Sub() myMain.ExitApplication())
        AddCommand(myProjectBar, "New Project", Sub() myMain.CreateNewProject())
        AddCommand(myProjectBar, "Open Project", Sub() myMain.OpenProject())
        ' Saving needs a loaded project, so this bar is created with aNeedsProject True, unlike
        ' the Project bar beside it.
        AddCommand(AddBar(myFileTab, "Save", True), "Save Project", Sub() myMain.SaveProjectAndAll())
        Dim mySettingsBar As RibbonBar = AddBar(myFileTab, "Settings", False)
        AddCommand(mySettingsBar, "Export Settings", Sub() myMain.ExportSettings())
        AddCommand(mySettingsBar, "Import Settings", Sub() myMain.LoadSettings())
        AddCommand(mySettingsBar, "Options", Sub()
                                                 ' The options control may come back Nothing, and
                                                 ' then nothing is added to the workbook.
                                                 Dim myOptionsControl As GenericEditingControl = myMain.HandleCreateGenericControl(UserOptions.GetInstance, "Options", Nothing)
                                                 If myOptionsControl IsNot Nothing Then myMain.AddControl(myOptionsControl, Me)
                                             End Sub)
        Dim myWindowBar As RibbonBar = AddBar(myFileTab, "Window", False)
        ' A new workbook always opens in the Normal window state, whatever state this one is in.
        AddCommand(myWindowBar, "New Workbook", Sub() myMain.AddNewWorkbook(FormWindowState.Normal))
        AddCommand(myWindowBar, "Full Screen", Sub() myMain.MakeApplicationFullScreen())
        AddCommand(myWindowBar, "Lock Workbooks", Sub() myMain.LockAllWorkbooks())
        AddCommand(myWindowBar, "Unlock Workbooks", Sub() myMain.UnlockAllWorkbooks())
        AddCommand(myWindowBar, "Exit", Sub() myMain.ExitApplication())

        Dim myTimingTab As RibbonTabItem = RibbonControl1.CreateRibbonTab("Timing", "TimingTab")
        ' Every bar on this tab and on the tabs after it is created with aNeedsProject True, so it
        ' stays disabled until Main reports a loaded project.
        Dim myConnectionBar As RibbonBar = AddBar(myTimingTab, "Connection", True)
        AddCommand(myConnectionBar, "Connect", Sub() myMain.ConnectToActiveChampionship())
        AddCommand(myConnectionBar, "Disconnect", Sub() myMain.DisconnectFromNetwork())
        Dim myReplayBar As RibbonBar = AddBar(myTimingTab, "Replay", True)
        AddCommand(myReplayBar, "Replay Database", Sub() myMain.ReplayDatabase())
        AddCommand(myReplayBar, "Replay Championship", Sub() myMain.StartReplayFromActiveChampionship())
        AddCommand(myReplayBar, "Replay Repository", Sub() myMain.StartReplayFromRepositoryFromActiveChampionship())
        AddCommand(myReplayBar, "Stop Replay", Sub() myMain.StopReplay())
        AddCommand(myReplayBar, "Auto Replay Export", Sub() myMain.ShowAutoReplayExportControl(Me))
        Dim myImportBar As RibbonBar = AddBar(myTimingTab, "Import", True)
        ' These call methods of this class, which show a dialog first and reach Main only if the
        ' user confirms.
        AddCommand(myImportBar, "Import Data", AddressOf ImportData)
        AddCommand(myImportBar, "Bulk Import", AddressOf ImportBulkData)
        AddCommand(myImportBar, "Import Entry List", AddressOf ImportEntryList)
        AddCommand(myImportBar, "Export Entry List", AddressOf ExportEntryList)
        Dim myFlagsBar As RibbonBar = AddBar(myTimingTab, "Flags", True)
        AddCommand(myFlagsBar, "Green", Sub() myMain.ForceGreenFlag())
        AddCommand(myFlagsBar, "Yellow", Sub() myMain.ForceYellowFlag())
        AddCommand(myFlagsBar, "Full Course Yellow", Sub() myMain.ForceFullCourseYellowFlag())
        AddCommand(myFlagsBar, "Chequered", Sub() myMain.ForceCheckeredFlag())
        Dim mySessionBar As RibbonBar = AddBar(myTimingTab, "Session", True)
        AddCommand(mySessionBar, "Select Active Session", Sub() myMain.SelectActiveSession())
        AddCommand(mySessionBar, "Session State", Sub() myMain.UpdateSessionState())
        AddCommand(mySessionBar, "Set All Cars Pit In", Sub() myMain.SetAllCarsPitIn())
        AddCommand(mySessionBar, "Recover Session", Sub() myMain.RecoverSession())
        AddCommand(mySessionBar, "Reset", Sub() myMain.DispathRESET())
        AddCommand(mySessionBar, "Reset Displays", Sub() myMain.DispathRESET_UI())

        Dim myItemsTab As RibbonTabItem = RibbonControl1.CreateRibbonTab("Project Items", "ProjectItemsTab")
        Dim myAddBar As RibbonBar = AddBar(myItemsTab, "Add", True)
        AddCommand(myAddBar, "Cars", Sub() myMain.UserAddNewCars())
        AddCommand(myAddBar, "Category", Sub() myMain.AddNewCustomCategory())
        AddCommand(myAddBar, "Tyre Manufacturer", Sub() myMain.AddNewTyreManufacturer())
        AddCommand(myAddBar, "Filter", Sub() myMain.AddNewGlobalFilter())
        AddCommand(myAddBar, "Track", Sub() myMain.AddNewTrackConfiguration())
        AddCommand(myAddBar, "Championship", Sub() myMain.AddNewChampionshipProjectItem())
        AddCommand(myAddBar, "Report Profile", Sub() myMain.AddNewReportProfile())
        AddCommand(myAddBar, "Excel Export Profile", Sub() myMain.AddNewLiveExcelExportProfile())
        Dim myItemImportBar As RibbonBar = AddBar(myItemsTab, "Import", True)
        AddCommand(myItemImportBar, "Track", Sub() myMain.ImportTrack())
        AddCommand(myItemImportBar, "Championship", Sub() myMain.ImportChampionship())
        AddCommand(myItemImportBar, "Report Profile", Sub() myMain.ImportReportProfile())
        AddCommand(myItemImportBar, "Excel Export Profile", Sub() myMain.ImportLiveExcelExportProfile())
        AddCommand(myItemImportBar, "Layout", Sub() myMain.ImportLayout())
        Dim mySortBar As RibbonBar = AddBar(myItemsTab, "Group Cars", True)
        AddCommand(mySortBar, "By Category", Sub() myMain.FilterCarProjectItemsByCategory())
        AddCommand(mySortBar, "By Tyre Manufacturer", Sub() myMain.FilterCarProjectItemsByTyreManufacturer())
        AddCommand(mySortBar, "No Grouping", Sub() myMain.RemoveCarProjectItemsFilter())
        Dim myMaintenanceBar As RibbonBar = AddBar(myItemsTab, "Maintenance", True)
        AddCommand(myMaintenanceBar, "Update Cars", Sub() myMain.UpdateAllCarProjectItems())
        AddCommand(myMaintenanceBar, "Drive Times", Sub() myMain.RefreshAllDriveTimeCalculations())
        AddCommand(myMaintenanceBar, "Database Maintenance", Sub() myMain.PerformDatabaseMaintenance())
        AddCommand(myMaintenanceBar, "Sync Files", Sub() myMain.SyncAllRemoteFiles(True))

        Dim myDisplaysTab As RibbonTabItem = RibbonControl1.CreateRibbonTab("Displays", "DisplaysTab")
        Dim myDisplaysBar As RibbonBar = AddBar(myDisplaysTab, "New Display", True)
        ' Every worksheet type that the project factory knows by ID, as it stands in the build.
        For Each myID As ProjectFactory.IProjectObjectTypes In [Enum].GetValues(GetType(ProjectFactory.IProjectObjectTypes))
            Dim myType As Type = ProjectFactory.GetProjectObjectTypeFromID(myID)
            ' IDs that the factory maps to no type, or to a type that is not a worksheet control,
            ' get no button.
            If myType Is Nothing OrElse Not GetType(Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl).IsAssignableFrom(myType) Then Continue For
            ' myType is declared inside the loop, so each lambda captures its own type rather than
            ' the last one the loop saw. The button text is the enum member's name.
            AddCommand(myDisplaysBar, myID.ToString(), Sub() myMain.AddNewWorksheetControl(myType, Me))
        Next
        Dim myToolsBar As RibbonBar = AddBar(myDisplaysTab, "Tools", True)
        AddCommand(myToolsBar, "Car Scoreboard", Sub() myMain.OpenCarScoreboard(Me))
        AddCommand(myToolsBar, "Car Quick Options", Sub() myMain.ShowCarQuickOptions(Me))
        AddCommand(myToolsBar, "Strategy Planner", Sub() myMain.OpenStrategyPlanner(Me))
        AddCommand(myToolsBar, "Main Gap Graph", Sub() myMain.HandleAddNewMainGapGraph(Me))
        ' The display worksheets that no project object type names.
        Dim myMoreDisplaysBar As RibbonBar = AddBar(myDisplaysTab, "More Displays", True)
        ' These types are named one by one because the enum loop above adds only the types that
        ' the project factory maps from an ID.
        AddCommand(myMoreDisplaysBar, "Lap Numeric Tag Graph", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.Graphing.LapNumericTagGraph.LapNumericTagGraphControl), Me))
        AddCommand(myMoreDisplaysBar, "Scatter Plot", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.Graphing.ScatterPlot.ScatterPlotUserControl), Me))
        AddCommand(myMoreDisplaysBar, "GPS Speed Trace", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.GpsData.GpsSpeedTraceControl), Me))
        AddCommand(myMoreDisplaysBar, "Track Gap Display", Sub() myMain.AddNewWorksheetControl(GetType(TrackGapDisplay), Me))
        AddCommand(myMoreDisplaysBar, "Tow Analysis", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.TowAnalysis.TowAnalysisScoreboardUserInterface), Me))
        AddCommand(myMoreDisplaysBar, "Stint Analysis", Sub() myMain.AddNewWorksheetControl(GetType(StintAnalysisWorksheetControl), Me))
        AddCommand(myMoreDisplaysBar, "Advanced Car Stopwatch", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.AdvancedCarStopwatch.AdvancedCarStopwatchWorksheetControl), Me))
        AddCommand(myMoreDisplaysBar, "Car Off Track", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.CarOffTrack.CarOffTrackDisplayControl), Me))
        AddCommand(myMoreDisplaysBar, "Green Timer", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.Counters.GreenTimeCounter), Me))
        AddCommand(myMoreDisplaysBar, "Push To Pass Dashboard", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.Push2Pass.Push2PassDashboardControl), Me))
        AddCommand(myMoreDisplaysBar, "Attack Mode", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.Scoreboards.UserInterfaces.AttackModeScoreboardUserInterface), Me))
        AddCommand(myMoreDisplaysBar, "Championship Points", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.Scoreboards.UserInterfaces.ChampionshipPointsScoreboardUserInterface), Me))
        AddCommand(myMoreDisplaysBar, "Oval Qualifying", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.Scoreboards.UserInterfaces.OvalQualifyingScoreboardUserInterface), Me))
        AddCommand(myMoreDisplaysBar, "Session Notes", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.Scoreboards.UserInterfaces.SessionNotesUserInterface), Me))
        AddCommand(myMoreDisplaysBar, "Loop Crossings", Sub() myMain.AddNewWorksheetControl(GetType(LoopCrossingsScoreboard), Me))
        AddCommand(myMoreDisplaysBar, "Time Of Day", Sub() myMain.AddNewWorksheetControl(GetType(TimeOfDayClock), Me))
        AddCommand(myMoreDisplaysBar, "IndyCar Clock", Sub() myMain.AddNewWorksheetControl(GetType(IndyCarClock), Me))
        AddCommand(myMoreDisplaysBar, "Pit Lights", Sub() myMain.AddNewWorksheetControl(GetType(PitLightStatusWorksheet), Me))
        AddCommand(myMoreDisplaysBar, "Connection Status", Sub() myMain.AddNewWorksheetControl(GetType(ConnectionStatusWorksheet), Me))
        AddCommand(myMoreDisplaysBar, "Session Data Export", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.Export.SessionDataExportUserControl), Me))
        AddCommand(myMoreDisplaysBar, "IndyCar Telemetry Exporter", Sub() myMain.AddNewWorksheetControl(GetType(WinFormsControls.IndycarTelemetryReader.IndycarTelemetryExporterControl), Me))
        AddCommand(myMoreDisplaysBar, "Blank", Sub() myMain.AddNewWorksheetControl(GetType(BlankWorksheetControl), Me))

        Dim myLayoutTab As RibbonTabItem = RibbonControl1.CreateRibbonTab("Layouts and Reports", "LayoutsTab")
        Dim myLayoutBar As RibbonBar = AddBar(myLayoutTab, "Layout", True)
        AddCommand(myLayoutBar, "New Layout", Sub() myMain.AddNewLayoutToProject())
        AddCommand(myLayoutBar, "Save Layout", Sub() myMain.SaveCurrentLayout())
        AddCommand(myLayoutBar, "Reload Layout", Sub() myMain.ReloadCurrentLayout())
        Dim myReportBar As RibbonBar = AddBar(myLayoutTab, "Reports", True)
        ' The lambda reads myWorkbookName when the button is clicked, not when the ribbon is
        ' built, so a rename after construction is used.
        AddCommand(myReportBar, "Generate Report", Sub() myMain.GenerateReport(myWorkbookName))
        AddCommand(myReportBar, "Save As Template", Sub() myMain.SaveCurrentProjectAsTemplate())
    End Sub

    ''' <summary>
    ''' Creates a bar 10 pixels wide and 90 high. AddCommand widens it as buttons are added, so its
    ''' final width is 10 plus, for each button, the text width plus 16.
    ''' </summary>
    Private Function AddBar(aTab As RibbonTabItem, aText As String, aNeedsProject As Boolean) As RibbonBar
        Dim myBar As New RibbonBar With {.Text = aText, .Size = New Size(10, 90)}
        If aNeedsProject Then
            ' Sets the first state now, because the handler below fires only on a later change.
            myBar.Enabled = myMain.ProjectLoaded
            ' Only a change of ProjectLoaded re-evaluates the bar. The lambda captures myBar, so
            ' each bar gets its own handler on Main.
            AddHandler myMain.PropertyChanged, Sub(sender, e) If e.PropertyName = NameOf(Main.ProjectLoaded) Then myBar.Enabled = myMain.ProjectLoaded
        End If
        aTab.Panel.Controls.Add(myBar)
        Return myBar
    End Function

    Private Sub AddCommand(aBar As RibbonBar, aText As String, aCommand As Action)
        ' The button name joins the bar text and the command text, so commands with the same label
        ' on different bars keep distinct names, such as "Add_Track" and "Import_Track".
        Dim myButton As New ButtonItem(aBar.Text & "_" & aText, aText) With {.ImagePosition = eImagePosition.Top}
        ' The lambda adapts the parameterless Action to the Click event's signature, and aCommand
        ' runs at click time.
        AddHandler myButton.Click, Sub() aCommand()
        aBar.Items.Add(myButton)
        ' For example, a label 50 pixels wide in the bar's font widens the bar by 66, which leaves
        ' padding around the text.
        aBar.Width += TextRenderer.MeasureText(aText, aBar.Font).Width + 16
    End Sub

    Private Sub AddCommand(aParent As ButtonItem, aText As String, aCommand As Action)
        ' Drop-down items sit in the parent's popup, so no bar width is added here.
        Dim myButton As New ButtonItem(aParent.Name & "_" & aText, aText)
        AddHandler myButton.Click, Sub() aCommand()
        aParent.SubItems.Add(myButton)
    End Sub

#End Region

#Region "Commands that ask first"

    Private Sub ImportData()
        ' Using disposes the modal form after the dialog closes, whether or not the import runs.
        Using myForm As New TimingAndScoringDataImportForm()
            ' Cancelling or closing the dialog imports nothing.
            If myForm.ShowDialog(Me) = DialogResult.OK Then
                myMain.ImportData_MultipleFiles(myForm.GetFiles(), myForm.GetProtocolID(), myForm.GetSessionType())
            End If
        End Using
    End Sub

    Private Sub ImportBulkData()
        Using myForm As New TimingAndScoringBulkDataImportForm()
            If myForm.ShowDialog(Me) = DialogResult.OK Then
                ' Differs from ImportData in the form it uses and in the extra MergeFiles flag it
                ' passes on to Main.
                myMain.ImportData_MultipleFiles(myForm.GetFiles(), myForm.GetProtocol(), myForm.GetSessionType(), myForm.MergeFiles)
            End If
        End Using
    End Sub

    Private Sub ImportEntryList()
        ' One file type for each entry-list importer; the type picked gives the importer.
        Dim myImporters = Global.BrivoVik.Core.DataImportFactory.EntryListImporterDefinitions.Values.OrderBy(Function(x) x.Name).ToList()
        ' Each importer becomes one "Name|*.*" pair, so every filter accepts any file and picking
        ' a filter only selects the importer.
        Using myDialog As New OpenFileDialog With {.Filter = String.Join("|", myImporters.Select(Function(x) x.Name & "|*.*"))}
            If myDialog.ShowDialog(Me) = DialogResult.OK Then
                ' FilterIndex is 1-based. With importers named B and A the list is A, B; picking
                ' the second filter gives FilterIndex 2 and so myImporters(1), which is B.
                myMain.ImportEntryList(myDialog.FileName, myImporters(myDialog.FilterIndex - 1).ID)
            End If
        End Using
    End Sub

    Private Sub ExportEntryList()
        ' Export offers only CSV files.
        Using myDialog As New SaveFileDialog With {.Filter = "Entry list|*.csv"}
            If myDialog.ShowDialog(Me) = DialogResult.OK Then
                myMain.ExportEntryList(myDialog.FileName)
            End If
        End Using
    End Sub

#End Region

#Region "Handed on to Main"

    ''' <summary>
    ''' Opens the node's project item as a worksheet of this workbook.
    ''' </summary>
    Public Sub AddWorksheetFromNode(aNode As DevComponents.AdvTree.Node)
        ' A Nothing node is ignored, so callers such as the double-click handler may pass the node
        ' without checking it first.
        If aNode Is Nothing Then Exit Sub
        myMain.OpenProjectNode(aNode, Me)
    End Sub

    Private Sub HandleWorksheetRenameRequired(aWorksheetControl As Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl, aNewName As String) Handles myWorkbookDockControl.WorksheetRenameRequired
        ' Rename requests from the dock control go to Main with the new name; the workbook does
        ' not rename the control itself.
        myMain.RenameWorksheetItem(aWorksheetControl, aNewName)
    End Sub

    Private Sub HandleAddNewControl(aControl As Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl) Handles myWorkbookDockControl.AddNewControl
        ' New controls from the dock control are added through Main, with this workbook as the
        ' target.
        myMain.AddControl(aControl, Me)
    End Sub

    Private Sub HandlePlugInAddNewWorksheet(sender As Object, e As NewWorksheetEventArgs)
        ' Every workbook hears the plug-in's event, but only the workbook the event names adds the
        ' worksheet, so it appears once.
        If ReferenceEquals(e.TargetWorkbook, Me) Then myMain.AddControl(e.NewWorksheet, Me)
    End Sub

    Private Sub HandlePlugInAddNewProjectItem(sender As Object, e As CreateNewProjectObjectEventArgs)
        ' Every workbook hears the plug-in; the one in use adds the item once.
        If ReferenceEquals(myMain.GetCurrentWorkbook(), Me) Then
            myMain.AddNewProjectItem(e.ParentFolderID, e.DefaultName, e.ProjectObjectType)
        End If
    End Sub

    Private Sub HandlePlayReplay() Handles WorkbookToolbar1.PlayReplay
        ' Play resumes a replay; starting one is done from the Timing tab's Replay bar.
        myMain.ResumeReplay()
    End Sub

    Private Sub HandlePauseReplay() Handles WorkbookToolbar1.PauseReplay
        myMain.PauseReplay()
    End Sub

    Private Sub HandleSeekToEndOfReplay() Handles WorkbookToolbar1.SeekToEndOfReplay
        myMain.SeekToEndOfReplay()
    End Sub

    Private Sub HandleSeekToSessionTime() Handles WorkbookToolbar1.SeekToSessionTime
        myMain.SeekToSessionTime()
    End Sub

    Private Sub HandleReplaySpeedChanged(aSpeed As Integer) Handles WorkbookToolbar1.ReplaySpeedChanged
        ' The speed from the toolbar goes to Main unchanged, with no range check here.
        myMain.ReplaySpeed = aSpeed
    End Sub

    Private Sub HandleNodeDoubleClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTree1.NodeDoubleClick
        ' myMain stays Nothing when only the parameterless constructor has run, and then a double
        ' click does nothing.
        If myMain IsNot Nothing Then AddWorksheetFromNode(e.Node)
    End Sub

#End Region

End Class
