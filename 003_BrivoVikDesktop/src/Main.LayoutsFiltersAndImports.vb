' Part of the main ribbon form that rebuilds the window arrangement from a saved layout, builds
' category and car trees for filters and graph selection, pushes user option values into
' myDataDistribution, and imports or exports session data and entry lists. ApplyLayout closes
' every workbook in myListOfWorkbooks, recreates one per saved WorkbookInformation, moves
' off-screen windows back to a default position, restores each dock definition and then closes
' tabs that came back without content. Layouts, filters, DMI items and tracks are kept as nodes of
' the "Tree1" project tree in myProject, found by folder ids such as "LayoutRootNode",
' "CarFilters" and "TrackProjItems". Most option handlers only pass UserOptions values, sometimes
' converted, to the data distribution object.
#Region " Imports "

Imports System.ComponentModel
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports BeldeVel.Core.WinForms.Helpers
Imports BeldeVel.Core.Logging
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.ProjectFramework
Imports BrivoVik.Desktop.SplitWorkbooks
Imports BrivoVik.Core.Communication
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Filtering
Imports BeldeVel.Core
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Helpers

#End Region

Partial Public Class Main
    Inherits RibbonForm
    Implements IUIUpdateControl
    Implements INotifyPropertyChanged

#Region "Fields"

#Disable Warning IDE0044 ' Add readonly modifier
#Enable Warning IDE0044 ' Add readonly modifier
#Disable Warning IDE0044 ' Add readonly modifier
#Enable Warning IDE0044 ' Add readonly modifier

#End Region

#Region "Implemented Events"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns True as soon as any saved entry has no match in aCurrentList under
    ''' WorkbookInformationComparer. Extra entries in the current list do not matter, and an empty
    ''' saved list gives False.
    ''' </summary>
    Private Function WorkbooksHaveBeenClosed(aCurrentList As List(Of WorkbookInformation), aSavedList As List(Of WorkbookInformation))
        For Each aSavedListItem In aSavedList
            If Not aCurrentList.Contains(aSavedListItem, new WorkbookInformationComparer()) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Does nothing when no layout has been applied yet. On confirmation it re-applies the same
    ''' object with updateCurrentLayout True, so the tree marker and CurrentLayout are set again as
    ''' well.
    ''' </summary>
    Public Sub ReloadCurrentLayout()
        If CurrentLayout IsNot Nothing Then
            If MessageBox.Show("Are you sure you want to restore the current layout?", "Restore layout", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                ApplyLayout(CurrentLayout, True)
            End If
        End If
    End Sub

    Public Sub ImportLayout()
        Dim LayoutFilePath As String = BeldeVel.Core.WinForms.Helpers.FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest("BrivoVik Layout (*.lay)|*.lay", "")
        ' An empty path from the file dialog helper means there is nothing to import, and the tree
        ' is left unchanged.
        If LayoutFilePath <> "" Then
            myProject.ImportItem("Tree1", myProject.GetFolderNodeById("Tree1", "LayoutRootNode"), LayoutFilePath, GetType(LayoutProjectObject))
        End If
    End Sub


    ''' <summary>
    ''' Replaces all open workbooks with those described by aLayoutProjectObject. Failures while
    ''' setting a dock definition or pruning tabs are logged per step, so the rest of the layout
    ''' still applies. The closing checks after the outer Try run even when the outer Try fails.
    ''' </summary>
    Public Sub ApplyLayout(aLayoutProjectObject As LayoutProjectObject, updateCurrentLayout As Boolean)
        Try
            If updateCurrentLayout Then
                ' Clears the ActiveLayout marker under the layout folder, then sets it on this
                ' layout's tree node, if it has one, so the tree shows which layout is in use.
                myProject.ClearActiveNodes("Tree1", myProject.GetFolderNodeById("Tree1", "LayoutRootNode"), "ActiveLayout")
                Dim aCurrentLayoutNode As Node = myProject.GetNodeItem(aLayoutProjectObject)
                If aCurrentLayoutNode IsNot Nothing Then
                    myProject.SetNodeAsActive("Tree1", aCurrentLayoutNode, "ActiveLayout")
                End If
            End If
            ' Stays True while workbooks are torn down, rebuilt and pruned, and is reset only
            ' after the pruning pass.
            myIsLoadingLayout = True

            'Close all workbooks 
            For index As Integer = myListOfWorkbooks.Count - 1 To 0 Step -1
                ' Goes from the last index down, so removing this workbook from myListOfWorkbooks
                ' inside the loop does not shift entries not yet visited.
                Dim aWorkbookToClose As Workbook = myListOfWorkbooks(index)
                RemoveWorkbook(aWorkbookToClose)
                aWorkbookToClose.Close()
            Next

            For Each aWorkbookInformation In aLayoutProjectObject.ListOfWorkbookInformation
                ' Each saved entry gets a fresh workbook. Its id, name, location and window state
                ' come from the saved information before the bounds checks below.
                Dim aWorkbook As Workbook = AddNewWorkbook(FormWindowState.Normal)
                aWorkbook.WorkbookID = aWorkbookInformation.WorkbookID
                aWorkbook.WorkbookName = aWorkbookInformation.WorkbookName
                aWorkbook.Location = aWorkbookInformation.WorkbookScreenLocation
                aWorkbook.WindowState = aWorkbookInformation.WorkbookFormWindowState
                If aWorkbook.WindowState = FormWindowState.Normal Then
                    aWorkbook.Size = aWorkbookInformation.WorkbookSize
                    ' The saved rectangle must fit wholly inside one screen's working area. For
                    ' example, a 400×300 window saved at (1800,100) on a single 1920-wide working
                    ' area ends at x=2200, so it is moved to (20,20) at 1125×547.
                    If Not IsOnScreen(New Rectangle(aWorkbookInformation.WorkbookScreenLocation, aWorkbookInformation.WorkbookSize)) Then
                        aWorkbook.WindowState = FormWindowState.Normal
                        aWorkbook.SetDesktopLocation(20, 20)
                        aWorkbook.Size = new Size(1125,547)
                    End If
                ElseIf aWorkbook.WindowState = FormWindowState.Minimized Then
                    ' A minimized window's saved bounds are not checked. It gets the fallback
                    ' position and size, so restoring it later shows it on screen.
                    aWorkbook.SetDesktopLocation(20, 20)
                    aWorkbook.Size = new Size(1125,547)
                ElseIf aWorkbook.WindowState = FormWindowState.Maximized Then
                    ' A maximized window's bounds reach past the working area, so each side is
                    ' pulled in by T=MAXIMIZED_WINDOW_THRESHOLD. Saved (X,Y) of W×H is tested as
                    ' (X+T,Y+T) of (W−2T)×(H−2T). If that still does not fit on a screen, the
                    ' workbook is set to Normal at the fallback bounds.
                    If not IsOnScreen (New Rectangle(New Point (aWorkbookInformation.WorkbookScreenLocation.X + MAXIMIZED_WINDOW_THRESHOLD, aWorkbookInformation.WorkbookScreenLocation.Y + MAXIMIZED_WINDOW_THRESHOLD), New Size (aWorkbookInformation.WorkbookSize.Width - 2 * MAXIMIZED_WINDOW_THRESHOLD, aWorkbookInformation.WorkbookSize.Height - 2 * MAXIMIZED_WINDOW_THRESHOLD))) Then
                        aWorkbook.WindowState = FormWindowState.Normal
                        aWorkbook.SetDesktopLocation(20, 20)
                        aWorkbook.Size = new Size(1125,547)
                    End If
                End If
                ' Splitter state is restored after the window bounds, so the split position
                ' applies to the final window size.
                aWorkbook.ExpandableSplitter1.Expanded = aWorkbookInformation.IsExpanded
                aWorkbook.ExpandableSplitter1.SplitPosition = aWorkbookInformation.SplitterDistance
                Try
                    ' If the saved dock definition cannot be applied, the workbook keeps its place
                    ' in the list. Its tabs are closed, with any error ignored, and a default bar
                    ' is created, so it is left empty rather than half built.
                    aWorkbook.WorkbookDockControl.DotNetBarManager1.Definition = aWorkbookInformation.LayoutString
                Catch ex As Exception
                    Try
                        aWorkbook.CloseAllTabs
                    Catch
                    End Try
                    aWorkbook.WorkbookDockControl.GetDefaultBar
                    LOGGER.Error(ex, "{E6404DA5-99C6-4A02-A3AE-EB98FA047916}", "Error setting the workbook layout string")
                End Try

                ' Raised in list order, so workbooks later in the saved list end up on top of
                ' earlier ones.
                aWorkbook.BringToFront()
            Next
            Try
                ' Pruning pass over every bar and dock item of every workbook, both loops going
                ' backwards because CloseDockTab removes items. AndAlso binds tighter than OrElse,
                ' so a tab is closed when its control is Nothing, or is a Worksheet whose
                ' WorksheetControl is Nothing. An exception anywhere ends the remaining pruning
                ' and is only logged.
                For Each aWorkbook In myListOfWorkbooks
                    For index1 As Integer = aWorkbook.WorkbookDockControl.DotNetBarManager1.Bars.Count - 1 To 0 Step -1
                        For index2 As Integer = aWorkbook.WorkbookDockControl.DotNetBarManager1.Bars.Item(index1).Items.Count - 1 To 0 Step -1
                            If CType(aWorkbook.WorkbookDockControl.DotNetBarManager1.Bars.Item(index1).Items.Item(index2), DockContainerItem).Control Is Nothing OrElse TypeOf CType(aWorkbook.WorkbookDockControl.DotNetBarManager1.Bars.Item(index1).Items.Item(index2), DockContainerItem).Control Is Worksheet AndAlso CType(CType(aWorkbook.WorkbookDockControl.DotNetBarManager1.Bars.Item(index1).Items.Item(index2), DockContainerItem).Control, Worksheet).WorksheetControl Is Nothing Then
                                aWorkbook.WorkbookDockControl.DotNetBarManager1.Bars.Item(index1).CloseDockTab(CType(aWorkbook.WorkbookDockControl.DotNetBarManager1.Bars.Item(index1).Items.Item(index2), DockContainerItem))
                            End If
                        Next
                    Next
                Next
            Catch ex As Exception
                LOGGER.Error(ex, "{E93AC944-EFB6-44DA-9084-A20B83FE9CF4}", "Error closing any invalid tabs in layout")
            End Try


            myIsLoadingLayout = False

            ' CurrentLayout changes, and PropertyChanged is raised for "CurrentLayoutName", only
            ' when the caller asked to update the current layout. A plain re-apply leaves binding
            ' targets untouched.
            If updateCurrentLayout Then
                CurrentLayout = aLayoutProjectObject
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentLayoutName"))
            End If
        Catch ex As Exception
            LOGGER.Error(ex, "{E61E2ACF-F0B6-4EC9-8733-D82791280B17}", "Error in ApplyLayout")
        End Try
        ' Runs even after a logged failure. A layout with no workbook entries, or one where
        ' everything was closed, still leaves one maximized workbook, which GetCurrentWorkbook
        ' relies on.
        CheckAllWorkbooks()
        If myListOfWorkbooks.Count = 0 Then
            Call AddNewWorkbook(FormWindowState.Maximized)
        End If
    End Sub

    ''' <summary>
    ''' Needs the whole rectangle inside a single screen's working area, which excludes taskbars. A
    ''' window straddling two monitors returns False even if the monitors together cover it.
    ''' </summary>
    private Function IsOnScreen ( aFormRect As Rectangle) As Boolean
        For Each aScreen As Screen In Screen.AllScreens
            If aScreen.WorkingArea.Contains(aFormRect) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the first workbook that reports holding a tab for the control, or Nothing when none
    ''' does.
    ''' </summary>
    Public Function GetWorkbookContainingItem(aWorksheetControl As IWorksheetControl) As Workbook
        For Each aWorkbook As Workbook In myListOfWorkbooks
            If aWorkbook.WorkbookContainsTab(aWorksheetControl) Then
                Return aWorkbook
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Prefers the workbook that has focus. Otherwise it falls back to the first one, so
    ''' myListOfWorkbooks must not be empty or the indexer throws.
    ''' </summary>
    Public Function GetCurrentWorkbook() As Workbook
        For Each aWorkbook As Workbook In myListOfWorkbooks
            If aWorkbook.ContainsFocus Then
                Return aWorkbook
            End If
        Next
        Return myListOfWorkbooks(0)
    End Function

    Public Sub ExitApplication()
        ' Set before the save prompt and put back if the user cancels, so the flag is True only
        ' while an exit is actually going ahead.
        isExitApplication = True
        If SaveLayoutForPersistance() = DialogResult.Cancel Then
            isExitApplication = False
            Exit Sub
        End If

        'Close all workbooks 
        For index As Integer = myListOfWorkbooks.Count - 1 To 0 Step -1
            myListOfWorkbooks.Item(index).Close()
        Next
    End Sub

    Public Sub ResetDataDistribution()

        ' The reset message is handled before the reset is carried out; the two calls are kept in
        ' this order.
        myDataDistribution.HandleResetMessagePublic()
        myDataDistribution.CarryOutResetPublic()

    End Sub


    Public Sub HandleAddFilterToProjectAsGlobalFilter(sender As Object, e As AddFilterToProjectEventArgs)
        ' The clone, not the event's own object, goes into the tree and the global list. It is
        ' added to myListOfGlobalFilters only if the add-item form reports success.
        Dim aFilterObject As FilterObject = CType(e.FilterObject.Clone(), FilterObject)
        If AddItemToTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "CarFilters"), "New Filter", aFilterObject, False) Then
            myListOfGlobalFilters.Add(aFilterObject)
        End If

    End Sub

    Public Sub UpdateAllFilterControls()

    End Sub

    ''' <summary>
    ''' One node per category, named and labelled by CategoryName, with every car whose
    ''' CurrentCategoryID equals that name beneath it. Car nodes show CarNumber but are named by
    ''' CarID. All checkboxes start visible and checked, categories start collapsed, and both levels
    ''' are sorted before returning.
    ''' </summary>
    Public Function BuildFilterTreeNodeCollection() As NodeCollection
        Dim aNodeCollection As New NodeCollection
        For Each aCategoryProjectItem As CategoryProjectItem In myListOfCategoryProjectItems
            Dim aCategoryNode As New Node
            aCategoryNode.Text = aCategoryProjectItem.CategoryName
            aCategoryNode.Name = aCategoryProjectItem.CategoryName
            aCategoryNode.Tag = "Category"
            aCategoryNode.CheckBoxVisible = True
            aCategoryNode.Checked = True
            For Each aCarProjectItem As CarProjectItem In myListOfCarProjectItems
                If aCarProjectItem.CurrentCategoryID = aCategoryProjectItem.CategoryName Then
                    Dim aCarNode As New Node
                    aCarNode.Text = aCarProjectItem.CarNumber
                    aCarNode.Name = aCarProjectItem.CarID
                    aCarNode.Tag = "Car"
                    aCarNode.CheckBoxVisible = True
                    aCarNode.Checked = True
                    aCategoryNode.Nodes.Add(aCarNode)
                End If
            Next
            aCategoryNode.Collapse()
            aNodeCollection.Add(aCategoryNode)
        Next
        aNodeCollection.Sort()
        For Each aNode As Node In aNodeCollection
            aNode.Nodes.Sort()
        Next
        Return aNodeCollection
    End Function

    Public Sub AddNewGlobalFilter()
        ' With True the add-item form returns the created node, or Nothing on cancel. The filter
        ' object is then opened from that node and added to myListOfGlobalFilters.
        Dim newFilterNode As Node = AddItemToTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "CarFilters"), "New Filter", GetType(FilterObject), True)
        If newFilterNode IsNot Nothing Then
            Dim aFilterObject As FilterObject = CType(myProject.OpenItem(newFilterNode), FilterObject)
            myListOfGlobalFilters.Add(aFilterObject)
        End If
    End Sub

    ''' <summary>
    ''' With no active session every category is listed. During a session, a category appears only
    ''' if at least one car in it has active drivers, and only such cars are added. For example, an
    ''' active session with a category whose two cars both lack active drivers leaves that category
    ''' and both cars out.
    ''' </summary>
    Public Function GetGraphSelectionNodeCollection(showDriverSubNodes As Boolean, aShowCarSubNodes As Boolean, categoryCheckboxAvailable As Boolean) As NodeCollection
        Dim aNodeCollection As New NodeCollection
        For Each aCategoryProjectItem As CategoryProjectItem In myListOfCategoryProjectItems
            If Not myDataDistribution.IsSessionActive() OrElse myListOfCarProjectItems.Any(Function(aCar) aCar.CurrentCategoryID = aCategoryProjectItem.CategoryName AndAlso aCar.HasActiveDrivers) Then
                Dim aCategoryNode As New Node
                aCategoryNode.Text = aCategoryProjectItem.CategoryName
                aCategoryNode.Name = aCategoryProjectItem.CategoryName
                aCategoryNode.Tag = "Category"
                aCategoryNode.CheckBoxVisible = categoryCheckboxAvailable
                aCategoryNode.Checked = False
                aNodeCollection.Add(aCategoryNode)
            End If
        Next
        If aShowCarSubNodes Then
            For Each aCarProjectItem As CarProjectItem In myListOfCarProjectItems
                If Not myDataDistribution.IsSessionActive() OrElse aCarProjectItem.HasActiveDrivers Then
                    For Each aCategoryNode As Node In aNodeCollection
                        ' A car is added only under a category node already in the collection, so
                        ' cars of an omitted category are dropped.
                        If aCategoryNode.Name = aCarProjectItem.CurrentCategoryID Then
                            aCategoryNode.Nodes.Add(aCarProjectItem.GetGraphSelectionNode(showDriverSubNodes, True, False))
                        End If
                    Next
                End If
            Next
        End If
        aNodeCollection.Sort()
        If aShowCarSubNodes Then
            For Each aCategoryNode As Node In aNodeCollection
                aCategoryNode.Nodes.Sort()
            Next
        End If
        Return aNodeCollection
    End Function

    Public Function AddNewCarScoreboard(aCarProjectItem As CarProjectItem) As CarScoreboard3
        ' Only constructs the scoreboard for the car's id; placing it is left to the caller.
        Return New CarScoreboard3(aCarProjectItem.CarID)
    End Function


    Public Sub MakeApplicationFullScreen()
        ' Toggles every workbook between locked full screen and unlocked normal mode. isFullScreen
        ' is flipped after the loop, so during the loop it still holds the old mode.
        If isFullScreen Then
            For Each aWorkbook As Workbook In myListOfWorkbooks
                aWorkbook.UnlockWorkbook()
                aWorkbook.SetFullScreen(False)
            Next
        Else

            For Each aWorkbook As Workbook In myListOfWorkbooks
                aWorkbook.LockWorkbook()
                aWorkbook.SetFullScreen(True)
            Next
        End If

        isFullScreen = Not isFullScreen
    End Sub


    Public Sub UpdateXBestNumberOfLaps(aNumberOfLaps As Integer)
        myDataDistribution.UpdateXBestNumberOfLaps(aNumberOfLaps)
    End Sub


    ''' <summary>
    ''' Both values are passed on unchanged; the window size and the number of laps averaged are
    ''' separate settings.
    ''' </summary>
    Public Sub UpdateMovingLaptimeAverageNumberOfLaps(newWindowSize As Integer, numberOfLapsInAverage As Integer)
        myDataDistribution.UpdateMovingLaptimeAverageNumberOfLaps(newWindowSize, numberOfLapsInAverage)
    End Sub

    Public Sub UpdatePercentForXPercentBestLaps(aPercent As Integer)
        myDataDistribution.UpdatePercentForXPercentBestLaps(aPercent)
    End Sub

    Public Sub UpdateSessionSettingsFromUserOptions()
        ' Keeps the extra time before the current yellow plus the current-yellow part equal to the
        ' ExtraTime option by adjusting only the earlier part. For example, option 300, current
        ' yellow 120, earlier 100 gives a sum of 220, so the earlier part becomes 180.
        If myTotalExtraTimeBeforeCurrentYellow + myTotalExtraTimeCurrentYellow <> UserOptions.GetInstance().ExtraTime Then
            myTotalExtraTimeBeforeCurrentYellow = UserOptions.GetInstance().ExtraTime - myTotalExtraTimeCurrentYellow
        End If
        ' SessionLength is held in hours in the options and in seconds in the container, so 6 is
        ' compared as 21600. A session-length message is queued for broadcast, and the lap total
        ' refreshed, only when length, lap count or extra time differ.
        If myDataDistribution.RaceProjSettingsContainer.SessionLength <> UserOptions.GetInstance().SessionLength * 3600 OrElse myDataDistribution.RaceProjSettingsContainer.NumberOfLapsInSession <> UserOptions.GetInstance().NumberOfLapsInSession OrElse myDataDistribution.RaceProjSettingsContainer.ExtraTime <> UserOptions.GetInstance().ExtraTime Then
            myListOfMessagesForBroadcast.Add(New UserDefinedSessionLengthUIUpdateMessage(Guid.Empty, myControlID, UserOptions.GetInstance().SessionLength, UserOptions.GetInstance().ExtraTime, UserOptions.GetInstance().NumberOfLapsInSession))
            myTotalNumberOfLaps = UserOptions.GetInstance().NumberOfLapsInSession
        End If
        ' Always pushes the full set of race-finish parameters, turning stint minutes into seconds
        ' (×60) and session hours into seconds (×3600), whether or not anything changed.
        myDataDistribution.UpdateRaceFinishCalculationParametersFromOptions(UserOptions.GetInstance().PitStopLengthMode, UserOptions.GetInstance().CustomGTCStopTime, UserOptions.GetInstance().FixedStintLengthMinutes * 60, UserOptions.GetInstance().RaceLengthMode, UserOptions.GetInstance().SessionLength * 3600, UserOptions.GetInstance().ExtraTime, UserOptions.GetInstance().NumberOfLapsInSession, UserOptions.GetInstance().EnforcedNumberOfPitstopsEnabled, UserOptions.GetInstance().EnforcedNumberOfPitstops, My.Settings.DisableRaceProjectCalculations, UserOptions.GetInstance().PredictedStrategyType, UserOptions.GetInstance().RaceFinishMode, UserOptions.GetInstance().RaceFinishTimeOfDay, UserOptions.GetInstance().UseTimeOfDayForTimedSession, UserOptions.GetInstance().ExtraLapAfterTimeCertain)
        myRequestedRaceEndMode = UserOptions.GetInstance().RaceLengthMode
    End Sub

    Private Sub HandleOptionsUIUpdateRequired()
        ' Lap statistic settings go to the data distribution in one message, while the last-sector
        ' reset flag is a process-wide global set directly.
        myDataDistribution.HandleOptionsUIUpdateRequired(New UserOptionsUIUpdateMessage(UserOptions.GetInstance().XBestLapsQuantity, UserOptions.GetInstance().XPercentBestLapsPercentage, UserOptions.GetInstance().MovingLaptimeAverageWindowSize, UserOptions.GetInstance().MovingLaptimeAverageXBestLaps, UserOptions.GetInstance().LapTimesAsSpeeds))
        BrivoVikCoreGlobals.ResetLastSectorEveryLap = UserOptions.GetInstance().ResetLastSectorEveryLap
    End Sub

    Private Sub HandleTrackOptionsUIUpdateRequired()
        ' The map options message is put on both update queues. With an active track, its
        ' last-sent containers are reset before its current strategy parameters are passed to
        ' HandleTrackStrategyParametersChanged.
        myDataDistribution.UIUpdateManager.EnqueueMessageToBothQueues(New TrackMapOptionsUIUpdateMessage(UserOptions.GetInstance().CarToFollowOnTrackMap, UserOptions.GetInstance().SecondaryCarToFollowOnTrackMap, UserOptions.GetInstance().CarFollowingOnTrackMapEnabled, UserOptions.GetInstance().TimeLostCarsOnTrackMapEnabled, UserOptions.GetInstance().TimeLostForFuelOnlyPitstop, UserOptions.GetInstance().TimeLostForFuelAndTyresPitstop, UserOptions.GetInstance().RefuelCompensatedPitTimesEnabled, UserOptions.GetInstance().SecondsToAddPerLapOfFuelUsed, UserOptions.GetInstance().TimeForTyreAndDriverChange))
        If myActiveTrackProjectItem IsNot Nothing Then
            myActiveTrackProjectItem.ResetLastSentContainers()
            HandleTrackStrategyParametersChanged(Me, myActiveTrackProjectItem.GetParameterContainerChangedEventArgs())
        End If
    End Sub

    Private Sub HandleUpdateDrivingTimeCalculationSettings(aDrivingTimeCalculationSettingsContainer As DrivingTimeCalculationSettingsContainer)
        myDataDistribution.HandleUpdateDrivingTimeCalculationSettings(aDrivingTimeCalculationSettingsContainer)
    End Sub

    Private Sub HandleUpdateOptionsSettingsContainer()
        ' Speed units are MPH only for the Imperial scheme and KPH for any other. Custom make or
        ' team colours are copied into a new dictionary with each value turned into its string
        ' form.
        myDataDistribution.HandleUpdateOptionsSettingsContainer(New OptionsSettingsContainer() With {.SpeedUnits = If(UserOptions.GetInstance().UnitsScheme = eUnitsScheme.Imperial, eSpeedUnits.MPH, eSpeedUnits.KPH), .ProjectedLapTimeCalculationMode = UserOptions.GetInstance().ProjectedLapTimeCalculationMode, .ForceCarsOnTrackAtSectors = UserOptions.GetInstance().ForceCarsOnTrackAtSectors, .DefaultColouringMode = UserOptions.GetInstance().DefaultColouringMode, .CarMakesOrTeamsColours = UserOptions.GetInstance().CustomCarMakesOrTeamsColours.ToDictionary(Of String, String)(Function(k) k.Key, Function(v) v.Value.ToString())})
    End Sub

    Private Sub HandleLapTimeAsSpeedChanged()
        BrivoVikCoreGlobals.ShowLapTimesAsSpeed = UserOptions.GetInstance().LapTimesAsSpeeds
    End Sub


    ''' <summary>
    ''' Import data from multiple files into an application
    ''' </summary>
    ''' <param name="aFilePaths">Single session may be broken down into multiple files (e.g. qualfiying for each car into separate files)</param>
    ''' <param name="aProtocolID">Protocol ID used for this file</param>
    ''' <param name="aSessionType">Session Type</param>
    Public Sub ImportData_MultipleFiles(aFilePaths As List(Of List(Of String)), aProtocolID As Guid, aSessionType As eSessionType)
        ' Same as the full overload with session merging turned off.
        Me.ImportData_MultipleFiles(aFilePaths, aProtocolID, aSessionType, False)
    End Sub

    ''' <summary>
    ''' Import data from multiple files into an application
    ''' </summary>
    ''' <param name="aFilePaths">Single session may be broken down into multiple files (e.g. qualfiying for each car into separate files)</param>
    ''' <param name="aProtocolID">Protocol ID used for this file</param>
    ''' <param name="aSessionType">Session Type</param>
    ''' <param name="aMergeSessions">Indicates whether or not to merge sessions</param>
    Public Sub ImportData_MultipleFiles(aFilePaths As List(Of List(Of String)), aProtocolID As Guid, aSessionType As eSessionType, aMergeSessions As Boolean)
        ' An open network connection or a running replay must end first. Declining the disconnect
        ' prompt abandons the import before any dialog is created.
        If IsNetworkConnected Or IsReplayRunning Then
            If DirectCast(MessageBox.Show("You already have a connection running.  You must disconnect this, before a new connection can be made.  Would you like to disconnect?", "", MessageBoxButtons.YesNo), DialogResult) = DialogResult.Yes Then
                DisconnectFromNetwork()
            Else
                Exit Sub
            End If
        End If

        ' The progress dialog is assigned to the field before the import starts and shown only
        ' afterwards. ShowDialog blocks here until it closes, and the Using block then disposes
        ' it.
        myProgressDialog = New ProgressDialog(False, "Importing Data")

        myDataDistribution.ImportData_MultipleFiles(aFilePaths, aProtocolID, aSessionType, aMergeSessions)
        ' The null-conditional call advances the new-project wizard only when one is open.
        myNewProjectWizard?.AdvanceWizard(NewProjectWelcomeScreen.eWizardState.Import)

        myProgressDialog.StartPosition = FormStartPosition.CenterParent
        Using myDialog As ProgressDialog = myProgressDialog
            myDialog.ShowDialog()
        End Using

    End Sub

    Public Sub ImportEntryList(aFilePath As String, aProtocolID As Guid)
        ' The single path is wrapped in an array to match the data distribution's multi-file
        ' import.
        myDataDistribution.ImportEntryList({aFilePath}, aProtocolID)
    End Sub

    Public Sub ExportEntryList(aFilePath As String)
        ' Writes a comma-separated file, overwriting any existing one, in ISO-8859-15 encoding.
        ' There is one row per car, and the header has a name and report-name pair for as many
        ' drivers as the largest team. Any exception ends the export with a message box and
        ' nothing is logged.
        Dim aMaxNumberOfDrivers As Integer = GetMaxNumberOfDriversForCar()
        Try
            Using textWriter As New IO.StreamWriter(aFilePath, False, System.Text.Encoding.GetEncoding("iso-8859-15"))
                Dim headerRow As String = "Car #,Car Report Name,Class,Tyre Manufacturer,Team Name,Car Make,Car Colour,"
                For i = 0 To aMaxNumberOfDrivers - 1
                    headerRow = headerRow & String.Format("Driver {0} Name, Driver {0} Report Name,", i + 1)
                Next
                ' Removes the trailing comma left by the last driver pair, or by the fixed columns
                ' when no car has drivers.
                headerRow = headerRow.Trim(","c)
                textWriter.WriteLine(headerRow)
                For Each aCarProjectItem As CarProjectItem In myListOfCarProjectItems
                    ' The "Car #" column holds CarID, the class column holds CurrentCategoryID,
                    ' and the colour is written as its HTML form.
                    Dim buildString As String = aCarProjectItem.CarID & "," & aCarProjectItem.CarReportName & "," & aCarProjectItem.CurrentCategoryID & "," & aCarProjectItem.GetTyreManufacturerName() & "," & aCarProjectItem.TeamName & "," & aCarProjectItem.CarMake & "," & ColorFunctionsWinForms.GetHTMLOfColour(aCarProjectItem.CarColor)
                    For Each aDriverProjectItem As DriverProjectItem In aCarProjectItem.ListOfDrivers
                        buildString = buildString & "," & aDriverProjectItem.ID & "," & aDriverProjectItem.ReportName
                    Next
                    'now include blanks for remaining drivers
                    For i = 0 To aMaxNumberOfDrivers - aCarProjectItem.ListOfDrivers.Count - 1
                        ' Pads short teams so every row has the header's column count. With a
                        ' maximum of 3 drivers, a one-driver car gets two extra ",," pairs.
                        buildString = buildString & ",,"
                    Next
                    textWriter.WriteLine(buildString)
                Next
            End Using
            MessageBox.Show("Entry list exported successfully.")
        Catch ex As Exception
            MessageBox.Show("Error exporting entry list.")
        End Try
    End Sub

    Private Function GetMaxNumberOfDriversForCar() As Integer
        ' Starts at 0, so an empty car list gives a header with only the fixed columns.
        Dim result As Integer = 0
        For Each aCarProjectItem As CarProjectItem In myListOfCarProjectItems
            If aCarProjectItem.ListOfDrivers.Count > result Then
                result = aCarProjectItem.ListOfDrivers.Count
            End If
        Next
        Return result
    End Function


#End Region

    Public Sub ImportDMI(objectType As Type)
        Dim LayoutFilePath As String = BeldeVel.Core.WinForms.Helpers.FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest("BrivoVik DMI (*.dmi)|*.dmi", "")
        ' Same flow as ImportLayout, but the file goes into the "DMI" folder as whatever item type
        ' the caller passes.
        If LayoutFilePath <> "" Then
            myProject.ImportItem("Tree1", myProject.GetFolderNodeById("Tree1", "DMI"), LayoutFilePath, objectType)
        End If

    End Sub


    Public Sub AddNewTrackConfiguration()
        ' Creates a track through the add-item form and makes the returned node the active track
        ' straight away.
        Dim newTrackNode As Node = AddItemToTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "TrackProjItems"), "New Track", GetType(TrackProjectItem), True)
        ActivateTrack(newTrackNode)
    End Sub

    Public Function GetActiveTrack() As TrackProjectItem
        ' Returns Nothing when no project is loaded or no track node carries the ActiveTrack
        ' marker. Otherwise the active node is re-activated on every call before its item is
        ' opened and returned.
        If myProject Is Nothing Then Return Nothing
        Dim activeTrackNode = ProjectFramework.ProjectUtilities.GetActiveChildNode(myProject.GetFolderNodeById("Tree1", "TrackProjItems"), "ActiveTrack")
        If activeTrackNode Is Nothing Then Return Nothing
        ActivateTrack(activeTrackNode)
        Return CType(myProject.OpenItem(activeTrackNode), TrackProjectItem)
    End Function

End Class
