' Handles settings persistence, replay control and the lifecycle of worksheet controls for the
' main window. Controls come from myProjectFactory, the project tree or direct construction. They
' pass through InitializeControl, which registers them with myDataDistribution and the filter
' lists and attaches event handlers, and are then hosted by a Workbook through AddNewWorksheet.
' DeInitializeControl reverses that registration when a control closes. The shared lists
' myListOfFilterableControls, myListOfFilterAppliableControls, myListOfWorksheetObjects and
' myListOfWorkbooks tie these methods together, so a control should be initialized before it is
' hosted and deinitialized once when it closes.
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports System.ComponentModel
Imports System.IO

Partial Public Class Main
    Implements BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Only raises change notifications for the three race-mode properties so bound UI reads them
    ''' again; it changes no state itself.
    ''' </summary>
    Private Sub RefreshSessionType()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AutoRaceMode)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ManualRaceMode)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsRaceModeSelected)))

    End Sub

    ''' <summary>
    ''' Persists settings in sequence: race-mode flags into My.Settings, then user options, strategy
    ''' parameters to their file, WinForms control options, and finally the options of each known
    ''' plugin.
    ''' </summary>
    Public Sub SaveSettings()
        My.Settings.RaceMode = IsRaceModeSelected
        My.Settings.AutoRaceMode = AutoRaceMode
        UserOptions.GetInstance.SaveSettings()
        myStrategyParameters.Save(Globals.STRATEGY_TOOLS_SETTINGS_FILE_PATH)
        WinFormsControls.WinFormsControlsUserOptions.SaveSettings()
        For Each lPlugInInformation In myDictionaryOfKnownPlugins.Values
            ' Plugins that are not loaded, or that have no options object, are skipped rather than
            ' failing the whole save.
            If lPlugInInformation.Plugin IsNot Nothing AndAlso lPlugInInformation.Plugin.Options IsNot Nothing Then
                lPlugInInformation.Plugin.Options.SaveOptions()
            End If
        Next
    End Sub


    Public Sub ExportSettings()
        ' Export the settings to a file
        Dim lSaveFileDialog As New SaveFileDialog
        Dim lSettingsFolder = Core.Globals.MY_DOCUMENTS_FOLDER & "Backstage Settings"
        lSaveFileDialog.InitialDirectory = lSettingsFolder
        lSaveFileDialog.Filter = "HH Settings File|*.hhset"
        ' Cancelling the dialog or getting an empty file name leaves everything untouched.
        If lSaveFileDialog.ShowDialog = DialogResult.OK AndAlso lSaveFileDialog.FileName <> "" Then
            UserOptions.GetInstance.SaveSettingsFile(lSaveFileDialog.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same folder and filter as ExportSettings, so exported .hhset files appear in this
    ''' dialog by default.
    ''' </summary>
    Public Sub LoadSettings()
        ' Load the settings from a file
        Dim lOpenFileDialog As New OpenFileDialog
        Dim lSettingsFolder = Core.Globals.MY_DOCUMENTS_FOLDER & "Backstage Settings"
        lOpenFileDialog.InitialDirectory = lSettingsFolder
        lOpenFileDialog.Filter = "HH Settings File|*.hhset"
        If lOpenFileDialog.ShowDialog = DialogResult.OK AndAlso lOpenFileDialog.FileName <> "" Then
            UserOptions.GetInstance.LoadSettingsFile(lOpenFileDialog.FileName)
        End If
    End Sub


    ''' <summary>
    ''' Refreshes the filter of every registered filterable control. An exception from one control
    ''' is logged and the loop continues, so one faulty control does not block the rest.
    ''' </summary>
    Public Sub HandleClassLeaderChanged()
        For Each lIFilterableControl In myListOfFilterableControls
            Try
                lIFilterableControl.RefreshFilter()
            Catch Exception As Exception
                logger.[Error](Exception, "{188019C0-9F81-42E5-B0BC-38EEEA436ED8}", "Error refreshing filter")
            End Try
        Next
    End Sub


    ''' <summary>
    ''' Attached to each filter object's ApplyFilterToAllControls event by InitializeControl. It
    ''' loads the same filter string into every registered control, including the control that
    ''' raised the event.
    ''' </summary>
    Public Sub HandleApplyFilterToAllControls(sender As Object, e As WinFormsControls.Filtering.ApplyFilterToAllControlsEventArgs)
        For Each lIFilterableControl In myListOfFilterableControls
            Try
                lIFilterableControl.FilterObject.LoadFromString(e.FilterString)
            Catch Exception As Exception
                logger.[Error](Exception, "{54C112CC-6902-4C51-A902-92D70A0BA1AF}", "Error applying filter to all controls")
            End Try
        Next
    End Sub


    Public Sub ResumeReplay()
        myDataDistribution.ResumeReplay()
    End Sub

    Public Sub PauseReplay()
        myDataDistribution.PauseReplay()
    End Sub

    ''' <summary>
    ''' Double.MaxValue is past any session time, so the seek targets the end of the replay. The
    ''' progress dialog is shown modally only when SeekSessionTime returns True. It is kept in a
    ''' field so other members of Main can reach it, and Using disposes it once ShowDialog returns.
    ''' </summary>
    Public Sub SeekToEndOfReplay()
        myProgressDialog = New ProgressDialog(False, "Advancing replay")
        If myDataDistribution.SeekSessionTime(Double.MaxValue) Then
            myProgressDialog.StartPosition = FormStartPosition.CenterParent
            Using myDialog As ProgressDialog = myProgressDialog
                myDialog.ShowDialog()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Reads and writes straight through to myDataDistribution. The setter exits early when the
    ''' value is unchanged, so PropertyChanged fires only on a real change.
    ''' </summary>
    Public Property ReplaySpeed As Integer
        Get
            Return myDataDistribution.ReplaySpeed
        End Get
        Set
            If ReplaySpeed = Value Then
                Exit Property
            End If
            myDataDistribution.ReplaySpeed = Value
            RaisePropertyChanged(NameOf(ReplaySpeed))
        End Set
    End Property

    ''' <summary>
    ''' Works like SeekToEndOfReplay, but with a time chosen by the user. AndAlso means no seek is
    ''' attempted when the form is cancelled; in that case the progress dialog is created but never
    ''' shown.
    ''' </summary>
    Public Sub SeekToSessionTime()
        myProgressDialog = New ProgressDialog(False, "Advancing replay")
        Dim form = New HHReplayTimeSelectionForm()
        If form.ShowDialog() = DialogResult.OK AndAlso
               myDataDistribution.SeekSessionTime(form.TotalTime) Then
            myProgressDialog.StartPosition = FormStartPosition.CenterParent
            Using myDialog As ProgressDialog = myProgressDialog
                myDialog.ShowDialog()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a car from the CarConfig folder of the project tree. A cancelled pick
    ''' returns Nothing and nothing is added.
    ''' </summary>
    Public Sub OpenCarScoreboard(aWorkbook As Workbook)
        Dim lCarObject As CarProjectItem = OpenItemFromTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "CarConfig"))
        If lCarObject Is Nothing = False Then
            Dim lCarScoreboard = New CarScoreboard3(lCarObject.CarID)
            AddControl(lCarScoreboard, aWorkbook)
        End If
    End Sub

    Public Sub OpenStrategyPlanner(aWorkbook As Workbook)
        AddControl(GetStrategyPlanner(), aWorkbook)
    End Sub

    ''' <summary>
    ''' Each call builds a new planner, passing myStrategyParameters, the same object that
    ''' SaveSettings writes to disk.
    ''' </summary>
    Public Function GetStrategyPlanner() As StrategySimulation.Planner.StrategyPlannerWorksheetControl
        Return New StrategySimulation.Planner.StrategyPlannerWorksheetControl(myStrategyParameters)
    End Function

    ''' <summary>
    ''' Falls back to False when no track item is active.
    ''' </summary>
    Private Function TrackAllowFirstLapAsBest() As Boolean
        If myActiveTrackProjectItem IsNot Nothing Then
            Return myActiveTrackProjectItem.AllowFirstLapAsBest
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Any exception while building the profile manager or the control is logged and yields
    ''' Nothing, so callers must check the result.
    ''' </summary>
    Friend Function GetReportProfileControl() As ReportProfileControl
        Dim lReportProfileControl As ReportProfileControl
        Try
            Dim lDesktopCarProfileManager = New DesktopCarProfileManager(myListOfCarProjectItems, myDataDistribution.CategoryList, myListOfSessionProjectItems, GetDatabaseConnectionString(myProject.DatabaseEngine), TrackAllowFirstLapAsBest())
            lReportProfileControl = New ReportProfileControl(Me, myListOfSessionProjectItems, myDataDistribution.CategoryList, lDesktopCarProfileManager, myReportStructureFileManager.ListOfReportStructures)
        Catch Exception As Exception
            logger.[Error](Exception, "{F4563712-491F-4B31-9E7D-532F494D6B5E}", "Error creating new report profile")
            lReportProfileControl = Nothing
        End Try
        Return lReportProfileControl
    End Function

    ''' <summary>
    ''' Accepts only objects implementing IWorksheetControl. A control not yet on a form is
    ''' initialized without forcing the active filter and returned for the caller to host. An
    ''' already hosted control is brought forward and Nothing is returned, so Nothing means either
    ''' "not a worksheet" or "already open".
    ''' </summary>
    Public Function AddProjectItemToWorkbook(aProjectObject As BeldeVel.ProjectFramework.Definitions.IProjectObject) As IWorksheetControl
        Dim lWorksheetControl As IWorksheetControl
        If GetType(IWorksheetControl).IsAssignableFrom(aProjectObject.GetType) Then
            lWorksheetControl = DirectCast(aProjectObject, IWorksheetControl)
        Else
            Return Nothing
        End If
        If DirectCast(lWorksheetControl, UserControl).ParentForm Is Nothing Then
            InitializeControl(lWorksheetControl, False)
            Return lWorksheetControl
        Else
            ' The tab is brought forward in the current workbook, not necessarily the workbook
            ' that hosts the control.
            DirectCast(lWorksheetControl, UserControl).ParentForm.BringToFront()
            GetCurrentWorkbook.BringTabToFront(lWorksheetControl)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the tree node's item and maps it to a worksheet control. If that control is already on
    ''' a form, it is brought forward instead of being added a second time.
    ''' </summary>
    Public Sub OpenProjectNode(aNode As Node, aWorkbook As Workbook)
        Dim lItem = myProject.OpenItem(aNode)
        If lItem Is Nothing = False Then
            Dim lNewControl = myProjectFactory.GetWorksheetControlForProjectObject(lItem)
            If lNewControl IsNot Nothing Then
                If DirectCast(lNewControl, UserControl).ParentForm Is Nothing Then
                    AddControl(lNewControl, aWorkbook)
                Else
                    DirectCast(lNewControl, UserControl).ParentForm.BringToFront()
                    GetCurrentWorkbook.BringTabToFront(lNewControl)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Unlike OpenProjectNode, this forces the active filter, does not check ParentForm and does
    ''' not host the control; the caller places it.
    ''' </summary>
    Public Function GetWorksheetForProjectNode(aNode As Node) As IWorksheetControl
        Dim lOpenItem = myProject.OpenItem(aNode)
        If lOpenItem Is Nothing Then
            Return Nothing
        Else
            Dim lNewControl = myProjectFactory.GetWorksheetControlForProjectObject(lOpenItem)
            If lNewControl IsNot Nothing Then InitializeControl(lNewControl, True)
            Return lNewControl
        End If

    End Function


    ''' <summary>
    ''' Refuses to switch while a browser-based timing connection exists, because that connection
    ''' needs its browser window.
    ''' </summary>
    Public Sub LoadLayout(aLayoutProjectObject As LayoutProjectObject)
        If HTMLScrapeBrowserControl IsNot Nothing OrElse CDPBrowserControl.Count > 0 Then
            MessageBox.Show("Before switching layout, please disconnect the connection to the timing. The connection requires the browser window to be open. Once the layout switch is performed, please reconnect again.", "Please disconnect the connection to the timing", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If CurrentLayout Is Nothing = False Then
            ' Yes saves first, No falls through and applies without saving, and Cancel aborts.
            ' With no current layout, the new one is applied without asking.
            Select Case MessageBox.Show("Would you like to save the current layout before opening the new layout?" & Environment.NewLine & Environment.NewLine & "Selecting Yes will save the exact layout configuration you currently have showing on your screen(s) to the layout profile that is currently active. This will be the layout that is currently in bold text under Layouts in the Project Tree." & Environment.NewLine & Environment.NewLine & "Selecting No will discard any changes to the active layout you have made since last saving this layout.", "Save current layout", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                Case DialogResult.Yes
                    SaveCurrentLayout()
                Case DialogResult.No
                Case DialogResult.Cancel
                    Return
            End Select
        End If
        ApplyLayout(aLayoutProjectObject, True)
    End Sub


    Public Function LoadFilterObject(aFilterObject As WinFormsControls.Filtering.FilterObject) As FilterWorksheetControl
        ' The last constructor argument is True only when the filter lists neither cars nor
        ' categories. And evaluates both counts.
        If aFilterObject.ListOfCars.Count = 0 And aFilterObject.ListOfCategories.Count = 0 Then
            Return New FilterWorksheetControl(aFilterObject, BuildFilterTreeNodeCollection(), myListOfGlobalFilters, myListOfFilterableControls, True)
        Else
            Return New FilterWorksheetControl(aFilterObject, BuildFilterTreeNodeCollection(), myListOfGlobalFilters, myListOfFilterableControls, False)
        End If
    End Function


    ''' <summary>
    ''' Keeps one GenericEditingControl per edited object, compared by reference. When one exists,
    ''' its workbook and tab are brought forward and Nothing is returned. A new control is only
    ''' recorded in myListOfWorksheetObjects here, not initialized or hosted.
    ''' </summary>
    Public Function HandleCreateGenericControl(openedObject As Object, aName As String, anIcon As Drawing.Icon) As GenericEditingControl
        For Each lWorksheetControl In myListOfWorksheetObjects
            If TypeOf lWorksheetControl Is GenericEditingControl Then
                If ReferenceEquals(DirectCast(lWorksheetControl, GenericEditingControl).TheObject, openedObject) Then
                    Dim lworkbook = GetWorkbookContainingItem(lWorksheetControl)
                    If lworkbook Is Nothing Then
                        Return Nothing
                    Else
                        lworkbook.BringToFront()
                        lworkbook.BringTabToFront(lWorksheetControl)
                    End If
                    Return Nothing
                End If
            End If
        Next
        Dim lNewGenericControl As New GenericEditingControl(openedObject, aName, anIcon)
        myListOfWorksheetObjects.Add(lNewGenericControl)
        Return lNewGenericControl
    End Function


    Public Sub AddNewWorksheetControl(aType As Type, aWorkbook As Workbook)
        AddNewWorksheetControl(aType, aWorkbook, Nothing)
    End Sub

    ''' <summary>
    ''' A type that does not implement IWorksheetControl throws before any creation is attempted. A
    ''' factory failure is logged at debug level and nothing is added. Arguments are delivered
    ''' before naming and initialization.
    ''' </summary>
    Public Sub AddNewWorksheetControl(aType As Type, aWorkbook As Workbook, args As Object)
        If GetType(IWorksheetControl).IsAssignableFrom(aType) = False Then
            Throw New InvalidCastException("Types must implement the IWorksheetControl interface to be added as a worksheet.")
        End If
        Dim lNewObject As IWorksheetControl = Nothing
        Try
            lNewObject = myProjectFactory.GetNewWorksheetControl(aType)
        Catch Exception As Exception
            logger.Debug(Exception, "{393173F8-96CC-4B46-B21B-354A810FD280}", $"Failed to create control of type {aType}")
        End Try
        If lNewObject IsNot Nothing Then
            If TypeOf lNewObject Is WinFormsControls.Workbook.IArgsReceiverWorksheet Then
                DirectCast(lNewObject, WinFormsControls.Workbook.IArgsReceiverWorksheet).ReceiveArgs(args)
            End If
            ' Makes the worksheet name unique across all workbooks; see GetNewName.
            Dim newName As String = GetNewName(lNewObject.WorksheetName)
            lNewObject.WorksheetName = newName
            InitializeControl(lNewObject, True)
            ' With no workbook the control is initialized but not hosted, unlike AddControl, which
            ' falls back to the first workbook.
            If aWorkbook IsNot Nothing Then
                aWorkbook.AddNewWorksheet(lNewObject)
            End If
            ' Advances the new-project wizard only while it exists.
            myNewProjectWizard?.AdvanceWizard(NewProjectWelcomeScreen.eWizardState.CreateDisplays)
        End If
    End Sub


    ''' <summary>
    ''' Initializes first, then hosts. With aWorkbook Nothing, the first workbook is used, and LINQ
    ''' First throws when myListOfWorkbooks is empty.
    ''' </summary>
    Public Sub AddControl(aControl As IWorksheetControl, aWorkbook As Workbook)
        InitializeControl(aControl, True)
        If aWorkbook IsNot Nothing Then
            aWorkbook.AddNewWorksheet(aControl)
        Else
            myListOfWorkbooks.First.AddNewWorksheet(aControl)
        End If

    End Sub


    ''' <summary>
    ''' Returns an initialized control that is not placed in any workbook, or Nothing when the
    ''' factory fails.
    ''' </summary>
    Public Function GetNewControl(aType As Type, aName As String) As IWorksheetControl
        Dim lNewObject As IWorksheetControl = Nothing
        Try
            lNewObject = myProjectFactory.GetNewWorksheetControl(aType)
        Catch Exception As Exception
            logger.Debug(Exception, "{5350780B-9E41-403D-BD4A-C25849D9EF75}", $"Failed to create control of type {aType}")
        End Try
        If lNewObject Is Nothing Then
            Return Nothing
        Else
            InitializeControl(lNewObject, True)
            Return lNewObject
        End If
    End Function


    ''' <summary>
    ''' Appends "(n)" to the base name until no workbook contains it. Example with "Graph" and
    ''' "Graph(1)" taken: pass one finds "Graph" taken and tries "Graph(1)" with counter 2; pass two
    ''' finds it taken and tries "Graph(2)"; pass three finds it free and returns "Graph(2)".
    ''' </summary>
    Public Function GetNewName(aBaseName As String)
        Dim lNameFound As Boolean = False
        Dim counter = 1
        Dim newName = aBaseName
        Do Until lNameFound
            lNameFound = True
            For Each lWorkbook In myListOfWorkbooks
                ' The result is overwritten for each workbook, and the loop exits on the first
                ' conflict, so one clash is enough to reject the name.
                lNameFound = Not lWorkbook.WorkbookContainsName(newName)
                If lNameFound = False Then
                    Exit For
                End If
            Next
            If lNameFound = False Then
                ' The suffix is built from aBaseName, not newName, so suffixes never nest as
                ' "Graph(1)(2)".
                newName = aBaseName & "(" & counter & ")"
            End If
            counter += 1
        Loop
        Return newName
    End Function

    ''' <summary>
    ''' Checks each interface separately, so one control can be registered in several ways. Handlers
    ''' are attached on every call, so each call should be matched by exactly one
    ''' DeInitializeControl.
    ''' </summary>
    Public Sub InitializeControl(aControl As Object, aForceActiveFilter As Boolean)
        If GetType(WinFormsControls.Filtering.IFilterableControl).IsAssignableFrom(aControl.GetType) Then
            Dim lIfilterable = DirectCast(aControl, WinFormsControls.Filtering.IFilterableControl)
            Dim lFilterObject = lIfilterable.FilterObject
            If lFilterObject IsNot Nothing Then
                ' Both the filter object and the control join the lists only when a filter object
                ' exists. The control is added to myListOfFilterableControls once, even on
                ' repeated calls.
                myDataDistribution.RegisterIUIUpdateControl(lFilterObject)
                AddHandler lFilterObject.AddFilterToProject, AddressOf HandleAddFilterToProjectAsGlobalFilter
                AddHandler lFilterObject.ApplyFilterToAllControls, AddressOf HandleApplyFilterToAllControls
                If myListOfFilterableControls.Contains(aControl) = False Then
                    myListOfFilterableControls.Add(aControl)
                End If
                ' With aForceActiveFilter set, the project's active filter, if any, is pushed into
                ' the new control's filter.
                If aForceActiveFilter = True Then
                    Dim lFilterProjectObject = GetActiveFilter()
                    If lFilterProjectObject IsNot Nothing Then
                        lFilterObject.ApplyFilterProjectObjectToControl(lFilterProjectObject)
                    End If
                End If
            End If
        End If
        If GetType(WinFormsControls.Filtering.IFilterAppliableControl).IsAssignableFrom(aControl.GetType) Then
            ' A control already tracked as filterable is not also tracked as filter-appliable.
            If myListOfFilterableControls.Contains(aControl) = False Then
                If myListOfFilterAppliableControls.Contains(aControl) = False Then
                    myListOfFilterAppliableControls.Add(aControl)
                End If
            End If
        End If
        If GetType(BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl).IsAssignableFrom(aControl.GetType) Then
            myDataDistribution.RegisterIUIUpdateControl(DirectCast(aControl, BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl))
        End If
        If GetType(BeldeVel.ProjectFramework.Definitions.IProjectObject).IsAssignableFrom(aControl.GetType) Then
            AddHandler DirectCast(aControl, BeldeVel.ProjectFramework.Definitions.IProjectObject).AddObjectToProject, AddressOf SaveObjectToProject
        End If
        ' Opening a track item refreshes which track node is marked active.
        If TypeOf aControl Is TrackProjectItem Then
            UpdateActiveTrackNode()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors InitializeControl. A Nothing control is logged, then the type check throws and the
    ''' outer Catch logs the exception, so nothing is removed. Every failure here is logged and
    ''' swallowed, so closing never throws to the caller.
    ''' </summary>
    Public Sub DeInitializeControl(aControl As Object)

        Try
            If aControl Is Nothing Then
                logger.ErrorExt("{56877A90-7E7A-4A7D-A89E-CBBC79F7CB52}", "aControl is null in Main.DeInitializeControl()")
            End If
            If GetType(WinFormsControls.Filtering.IFilterableControl).IsAssignableFrom(aControl.GetType) Then
                HandleCloseIFilterableControl(DirectCast(aControl, WinFormsControls.Filtering.IFilterableControl))
            End If
            If GetType(WinFormsControls.Filtering.IFilterAppliableControl).IsAssignableFrom(aControl.GetType) Then
                myListOfFilterAppliableControls.Remove(DirectCast(aControl, WinFormsControls.Filtering.IFilterAppliableControl))
            End If
            If GetType(BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl).IsAssignableFrom(aControl.GetType) Then
                If myDataDistribution Is Nothing Then
                    logger.ErrorExt("{73D0EDA2-5A52-47E2-B957-661C9B8EBAF2}", "myDataDistribution is null in Main.DeInitializeControl()")
                End If
                myDataDistribution.DeregisterIUIUpdateControl(DirectCast(aControl, BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl))
            End If
            If GetType(BeldeVel.ProjectFramework.Definitions.IProjectObject).IsAssignableFrom(aControl.GetType) Then
                RemoveHandler DirectCast(aControl, BeldeVel.ProjectFramework.Definitions.IProjectObject).AddObjectToProject, AddressOf SaveObjectToProject
                ' Items not marked KeepOpen are also closed in the project tree by their in-memory
                ' ID.
                If DirectCast(aControl, BeldeVel.ProjectFramework.Definitions.IProjectObject).KeepOpen = False Then
                    If myProject Is Nothing Then
                        logger.ErrorExt("{68105240-316C-4A90-877D-BE34CFD5EB52}", "myProject is null in Main.DeInitializeControl()")
                    End If
                    myProject.CloseItem("Tree1", DirectCast(aControl, BeldeVel.ProjectFramework.Definitions.IProjectObject).InMemoryID, True)
                End If
            End If
        Catch Exception As Exception
            logger.Error(Exception, "{A0352407-5964-43DF-8709-07FD5266DFDF}", "There was an error in DeInitializeControl")
        End Try
    End Sub

    ''' <summary>
    ''' Handler attached in InitializeControl for AddObjectToProject. It finds the root folder that
    ''' the factory assigns to the sender's type and adds the object there through the add-item
    ''' form. Senders that are not project objects are ignored.
    ''' </summary>
    Private Sub SaveObjectToProject(sender As Object, e As BeldeVel.ProjectFramework.Definitions.AddObjectToProjectEventArgs)
        If GetType(BeldeVel.ProjectFramework.Definitions.IProjectObject).IsAssignableFrom(sender.GetType) Then
            Dim node = myProject.GetFolderNodeById("Tree1", myProjectFactory.GetRootNodeIdForProjectObject(sender.GetType))
            Dim lName As String = e.ObjectName
            AddItemToTreeUsingAddNewItemToTreeForm(node, lName, e.ObjectToAdd, False)
        End If
    End Sub


    ''' <summary>
    ''' Undoes the filter part of InitializeControl. TrimExcess shrinks the list's capacity after
    ''' removal, and the handlers are detached from the control's current FilterObject.
    ''' </summary>
    Private Sub HandleCloseIFilterableControl(sender As WinFormsControls.Filtering.IFilterableControl)
        myListOfFilterableControls.Remove(sender)
        myListOfFilterableControls.TrimExcess()
        If sender.FilterObject IsNot Nothing Then
            myDataDistribution.DeregisterIUIUpdateControl(sender.FilterObject)
            RemoveHandler sender.FilterObject.AddFilterToProject, AddressOf HandleAddFilterToProjectAsGlobalFilter
            RemoveHandler sender.FilterObject.ApplyFilterToAllControls, AddressOf HandleApplyFilterToAllControls
        End If
    End Sub

    ''' <summary>
    ''' Shortcut that adds a gap graph with no arguments, through the same naming and initialization
    ''' path as any new worksheet.
    ''' </summary>
    Public Sub HandleAddNewMainGapGraph(aWorkbook As Workbook)
        AddNewWorksheetControl(GetType(WinFormsControls.Graphing.GapGraphUserControl), aWorkbook)
    End Sub
End Class
