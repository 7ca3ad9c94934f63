' Keeps the car entries under the project tree's CarConfig folder grouped flat, by tyre
' manufacturer or by category, and manages the workbook windows that show copies of that tree.
' Every regrouping first flattens the folder through RemoveCarProjectItemsFilter, then rebuilds
' each workbook's tree from a deep copy of the main tree's root node. Adding cars, custom
' categories and tyre manufacturers updates both the project tree and the matching in-memory
' lists, so later regroupings see them. New workbooks get plug-in ribbon tabs and closing
' handlers, and closing the last workbook shuts the application down. Layouts are snapshots of
' every open workbook's window and docking state.
Imports System.ComponentModel
Imports CommandLine
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Layout
Imports BrivoVik.Core
Imports BrivoVik.ProjectFramework
Imports BeldeVel.Core.Logging
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop.Definitions.Interfaces.Windows
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Plugins
Imports BrivoVik.Desktop.ReleaseNoteInformation



Partial Public Class Main
	Implements IUIUpdateControl
	Implements INotifyPropertyChanged

#Region "Member Vars"

	''' <summary>
	''' Shadows any base PropertyChanged; it is raised with "CurrentLayoutName" when a layout is
	''' added, and the plug-in ribbon bars built in AddNewWorkbook listen to it for ProjectLoaded.
	''' </summary>
	Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Enums"


#End Region

#Region "Subs/Functions"

	''' <summary>
	''' Moves a car node to its new category group, but only while the tree is grouped by category;
	''' in any other sort mode nothing happens.
	''' </summary>
	Friend Sub HandleCarProjectItemCurrentCategoryChanged(sender As CarProjectItem)
		Select Case CarProjectItemSortMode
			Case Globals.CarProjectItemSortMode.Category
				Dim carNode As Node = myProject.GetNodeItem(sender.InMemoryID)

				Dim categoryRootNode As Node = myProject.GetFolderNodeById("Tree1", "CarConfig")

				' Title nodes are scanned from last to first and only the first one whose
				' TitleItemName equals the car's CurrentCategoryID is used; if none matches, the
				' tree and workbooks are left unchanged.
				For count As Integer = categoryRootNode.Nodes.Count - 1 To 0 Step -1
					If TypeOf categoryRootNode.Nodes(count).Tag Is BrivoVik.ProjectFramework.ProjectTreeTitleItem AndAlso
							DirectCast(categoryRootNode.Nodes(count).Tag, ProjectTreeTitleItem).TitleItemName = sender.CurrentCategoryID Then

						categoryRootNode.Nodes(count).Nodes.Add(carNode)
						categoryRootNode.Nodes(count).Nodes.Sort()
						' Workbook trees are copies, so each one is cleared and given a fresh deep
						' copy of the main root to show the moved node.
						For Each lWorkbook As Workbook In myListOfWorkbooks
							lWorkbook.AdvTree1.Nodes.Clear()
							Dim lNewRoot As Node = myMainTree.Nodes(0).DeepCopy
							lWorkbook.AdvTree1.Nodes.Add(lNewRoot)
						Next
						Exit For
					End If

				Next
		End Select
	End Sub
	''' <summary>
	''' Sort the car project items using the 'TyreManufacturer' as the Node. Use the TitleItem override in the PROJECT to create the Node
	''' A sub-Node will be created for each CarProjectItem which is assigned to the TyreManufacturerItem
	''' </summary>
	''' <remarks></remarks>
	Public Sub FilterCarProjectItemsByTyreManufacturer()
		' LockUI and UnlockUI bracket the whole rebuild; RemoveCarProjectItemsFilter does not
		' raise them itself.
		RaiseEvent LockUI()
		' Flattening first removes any earlier title nodes, and it resets the sort mode to NoSort,
		' so the mode must be set after this call.
		RemoveCarProjectItemsFilter()
		CarProjectItemSortMode = Globals.CarProjectItemSortMode.TyreManufacturer
		Dim carConfigNode As Node = myProject.GetFolderNodeById("Tree1", "CarConfig")
		Dim tyreManufacturerNode As Node = myProject.GetFolderNodeById("Tree1", "TyreManu")

		Dim tempTyreManufacturerNodeCollection As New NodeCollection
		Dim tempNoTyreManufacturerNodeCollection As New NodeCollection

		' Cars with no manufacturer are collected separately so they can be placed after the
		' sorted manufacturer groups.
		For Each lCarProjectItem As CarProjectItem In myListOfCarProjectItems
			If lCarProjectItem.TyreManufacturer Is Nothing Then
				'The car project item does not have a tyre manufacturer
				'So add it to the noTyreManufacturer group
				tempNoTyreManufacturerNodeCollection.Add(myProject.GetNodeItem(lCarProjectItem.InMemoryID))
			End If
		Next

		'Create a node for each tyre manufacturer
		For Each lTyreManufacturer As TyreManufacturerItem In myListOfTyreManufacturers
			Dim titleItem As New ProjectTreeTitleItem(lTyreManufacturer.TyreManufacturerName, lTyreManufacturer.TyreManufacturerName)
			Dim tempNode As New Node(lTyreManufacturer.TyreManufacturerName)
			tempNode.Tag = titleItem
			' The ProjectTreeTitleItem tag is also what HandleCarProjectItemCurrentCategoryChanged
			' checks for when it looks for group nodes.
			tempNode.DataKey = titleItem.GetType()
			For Each lCarProjectItem As CarProjectItem In myListOfCarProjectItems
				If lCarProjectItem.TyreManufacturer IsNot Nothing Then
					' Matching is by manufacturer name, not by object, so a car whose manufacturer
					' is a different instance with the same name still lands in this group.
					If lCarProjectItem.TyreManufacturer.TyreManufacturerName = lTyreManufacturer.TyreManufacturerName Then
						tempNode.Nodes.Add(myProject.GetNodeItem(lCarProjectItem.InMemoryID))
					End If
				End If
			Next
			tempTyreManufacturerNodeCollection.Add(tempNode)
		Next

		For Each lNode As Node In tempTyreManufacturerNodeCollection
			lNode.Nodes.Sort()
			myProject.GetFolderNodeById("Tree1", "CarConfig").Nodes.Add(lNode)
		Next
		' Sorting here orders the manufacturer groups; the no-manufacturer nodes are appended only
		' after this sort, so they come after the sorted groups.
		myProject.GetFolderNodeById("Tree1", "CarConfig").Nodes.Sort()

		'Add the 'NoTyreManufacturer' group to the bottom of the list in the carconfig node
		tempNoTyreManufacturerNodeCollection.Sort()
		For Each lNode As Node In tempNoTyreManufacturerNodeCollection
			myProject.GetFolderNodeById("Tree1", "CarConfig").Nodes.Add(lNode)
		Next

		' Same workbook refresh as in the other regrouping methods: clear each workbook tree and
		' add a deep copy of the main root.
		For Each lWorkbook As Workbook In myListOfWorkbooks
			lWorkbook.AdvTree1.Nodes.Clear()
			Dim lNewRoot As Node = myMainTree.Nodes(0).DeepCopy
			lWorkbook.AdvTree1.Nodes.Add(lNewRoot)
		Next
		RaiseEvent UnlockUI()
	End Sub
	''' <summary>
	''' Sort the car project items using the current category associated with that car. Use the TitleItem override in the PROJECT to create the Node.
	''' A sub-Node will be created for each CarProjectItem which is assigned to the CategoryProjectItem
	''' </summary>
	''' <remarks></remarks>
	Public Sub FilterCarProjectItemsByCategory()
		RaiseEvent LockUI()
		RemoveCarProjectItemsFilter()
		' Set after RemoveCarProjectItemsFilter, which would otherwise overwrite it with NoSort.
		CarProjectItemSortMode = Globals.CarProjectItemSortMode.Category
		Dim carConfigNode As Node = myProject.GetFolderNodeById("Tree1", "CarConfig")
		Dim categoryNode As Node = myProject.GetFolderNodeById("Tree1", "CategoryConfig")

		Dim tempCategoryNodeCollection As New NodeCollection

		'create a node for each category associated with a car project item
		For Each lCategoryProjectItem As CategoryProjectItem In myListOfCategoryProjectItems
			Dim titleItem As New ProjectTreeTitleItem(lCategoryProjectItem.CategoryName, lCategoryProjectItem.CategoryName)
			Dim tempNode As New Node(lCategoryProjectItem.CategoryName)
			tempNode.Tag = titleItem
			tempNode.DataKey = titleItem.GetType()
			For Each lCarProjectItem As CarProjectItem In myListOfCarProjectItems
					' A car's CurrentCategoryID is compared with the category name, so a renamed
					' category no longer collects cars that still hold the old name.
					If lCarProjectItem.CurrentCategoryID = lCategoryProjectItem.CategoryName Then
						tempNode.Nodes.Add(myProject.GetNodeItem(lCarProjectItem.InMemoryID))
					End If
			Next
			tempCategoryNodeCollection.Add(tempNode)
		Next

		For Each lNode As Node In tempCategoryNodeCollection
			lNode.Nodes.Sort()
			myProject.GetFolderNodeById("Tree1", "CarConfig").Nodes.Add(lNode)
		Next
		myProject.GetFolderNodeById("Tree1", "CarConfig").Nodes.Sort()

		For Each lWorkbook As Workbook In myListOfWorkbooks
			lWorkbook.AdvTree1.Nodes.Clear()
			Dim lNewRoot As Node = myMainTree.Nodes(0).DeepCopy
			lWorkbook.AdvTree1.Nodes.Add(lNewRoot)
		Next
		RaiseEvent UnlockUI()
	End Sub

	''' <summary>
	''' Restores the flat layout: every car node directly under CarConfig, sorted, with the workbook
	''' trees rebuilt to match.
	''' </summary>
	Public Sub RemoveCarProjectItemsFilter()
		CarProjectItemSortMode = Globals.CarProjectItemSortMode.NoSort
		Dim carConfigNode As Node = myProject.GetFolderNodeById("Tree1", "CarConfig")
		Dim tempNodeCollection As New NodeCollection


		' Each car node is fetched before the Clear below, so removing the group nodes does not
		' lose the car nodes themselves.
		For Each lCarProjectItem As CarProjectItem In myListOfCarProjectItems
			Dim treeNode As Node = myProject.GetNodeItem(lCarProjectItem.InMemoryID)
			tempNodeCollection.Add(treeNode)
		Next

		carConfigNode.Nodes.Clear()

		For Each lNode As Node In tempNodeCollection
			carConfigNode.Nodes.Add(lNode)
		Next

		carConfigNode.Nodes.Sort()
		For Each lWorkbook As Workbook In myListOfWorkbooks
			lWorkbook.AdvTree1.Nodes.Clear()
			Dim lNewRoot As Node = myMainTree.Nodes(0).DeepCopy
			lWorkbook.AdvTree1.Nodes.Add(lNewRoot)
		Next
	End Sub

	''' <summary>
	''' Reapplies the current tree grouping and refreshes the filter controls after car data
	''' changes.
	''' </summary>
	Public Sub UpdateAllCarProjectItems()
		For Each lCpi As CarProjectItem In myListOfCarProjectItems
			Dim lcdi As CarDataItem = myDataDistribution.GetCarDataItemByID(lCpi.CarID)
		Next
		UpdateTreeFiltering()
		UpdateAllFilterControls()
	End Sub

	''' <summary>
	''' Shows the add-car dialog and, on OK, creates a project item, a tree node and a car data item
	''' for each entered ID not already in the project.
	''' </summary>
	Public Sub UserAddNewCars()
		Dim emn As New AddNewCarDialog(AddNewCarDialog.eAddNewMode.Car)
		If emn.ShowDialog() = Windows.Forms.DialogResult.OK Then
			For I As Integer = 0 To emn.Cars.Count - 1
				' Each new item is added to myListOfCarProjectItems before the next ID is checked,
				' so an ID entered twice in the dialog is created only once.
				If CarProjectItemExists(emn.Cars(I)) = False Then
					' The car ID fills both of the first two arguments, and the car gets a random
					' colour.
					Dim ncp As New CarProjectItem(emn.Cars(I), emn.Cars(I), "Unknown", "", "", BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetRandomColour, myDataDistribution.DbInbox, myDataDistribution.UIUpdateManager, myControlID)
					myProject.AddNewItem("Tree1", myProject.GetFolderNodeById("Tree1", "CarConfig"), emn.Cars(I), ncp)
					' The CarConfig folder is re-sorted after each insert so the new node takes
					' its ordered position.
					myProject.SortTreeNodes("Tree1", New ProjectTreeSorter, myProject.GetFolderNodeById("Tree1", "CarConfig"))

					myListOfCarProjectItems.Add(ncp)
					' This subscription is what lets a later category change move the car's node
					' while category grouping is active.
					AddHandler ncp.CurrentCategoryChanged, AddressOf HandleCarProjectItemCurrentCategoryChanged
					UpdateTreeFiltering()
					UpdateAllFilterControls()
					' The car data item takes its colour, report name, line and marker settings
					' from the new project item, so both start out with the same display values.
					Dim cdi As CarDataItem = myDataDistribution.GetNewCar(emn.Cars(I), emn.Cars(I),
																	   "Unknown", "Unknown", "", "",
																	   myDataDistribution.CurrentSessionID, ncp.CarColor, False, ncp.CarReportName,
					 ncp.LineStyle, New BrivoVik.Core.CarDataItemInitializationObject(ncp.LineWidth, ncp.MarkerColour, ncp.MarkerSize, ncp.MarkerStyle))

					myListOfAllCarDataItems.Add(cdi)
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Linear search by CarID; returns False for an empty list.
	''' </summary>
	Private Function CarProjectItemExists(aCarID As String) As Boolean
		For Each lCpi As CarProjectItem In myListOfCarProjectItems
			If lCpi.CarID = aCarID Then
				Return True
			End If
		Next
		Return False
	End Function

	''' <summary>
	''' Lets the user pick where a new custom category goes, using a copy of the CategoryConfig
	''' folder shown in a dialog, then adds it to the project, the data layer and the current
	''' workbook.
	''' </summary>
	Public Sub AddNewCustomCategory()
		If Not myProject Is Nothing Then
			' The index list records the path to CategoryConfig, so the node can be found again in
			' the live tree once the dialog has closed.
			Dim indexList As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(myProject.GetFolderNodeById("Tree1", "CategoryConfig"))
			Dim form As AddNewItemToTreeForm = New AddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "CategoryConfig").DeepCopy, "New Custom Category", indexList, AddNewItemToTreeForm.FormType.AddNewItem, "Add New Item")
			If form.tre_MainTree.Nodes.Count > 0 Then form.tre_MainTree.Nodes(0).Expanded = True
			' The dialog's tree is registered with the project as an extra tree while the dialog
			' is open; it is removed again on both exits below.
			myProject.AddNewTreeWithoutCopy("Tree1", form.tre_MainTree, New TreeTagContainer(indexList))

			If form.ShowDialog = Windows.Forms.DialogResult.OK Then

				'check to see if node is still valid
				Dim HHTCN As Node = ProjectUtilities.GetTreeNodeFromIndexList(myProject.GetProjectTreeByName("Tree1").MainTree, form.IndexListForNewNode)
				If HHTCN Is Nothing Then
					'the node has been removed
					myProject.RemoveTree("Tree1", form.tre_MainTree)
					Return
				End If
				Dim rand_color As Color = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetRandomColour()
				Dim ncg As New CategoryProjectItem(form.NewItemName, rand_color, myDataDistribution.UIUpdateManager)
				' Marks the category as user-created rather than one of the built-in categories.
				ncg.SetCustomFlag()
				Dim n As Node = myProject.AddNewItem("Tree1", HHTCN, form.NewItemName, ncg)
				myListOfCategoryProjectItems.Add(ncg)
				myDataDistribution.AddCategory(ncg.CategoryName)
				Dim w As Workbook = GetCurrentWorkbook()
				' The new category node is opened at once as a worksheet in the workbook returned
				' by GetCurrentWorkbook.
				w.AddWorksheetFromNode(n)
				UpdateTreeFiltering()
				UpdateAllFilterControls()
			End If
			myProject.RemoveTree("Tree1", form.tre_MainTree)
		End If
	End Sub

	''' <summary>
	''' Adds a tyre manufacturer through the generic add-item dialog; when the helper returns
	''' Nothing (for example when the dialog is abandoned), nothing is changed.
	''' </summary>
	Public Sub AddNewTyreManufacturer()
		Dim n As Node = AddItemToTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "TyreManu"), "New Tyre Manufacturer",
													GetType(TyreManufacturerItem), True)
		If Not n Is Nothing Then
			Dim tmi As TyreManufacturerItem = DirectCast(myProject.OpenItem(n), TyreManufacturerItem)
			' The name is copied from the node text because the tyre grouping matches cars by
			' TyreManufacturerName.
			tmi.TyreManufacturerName = n.Text
			myListOfTyreManufacturers.Add(tmi)
		End If

	End Sub

	''' <summary>
	''' Passes a reset to the data distribution layer.
	''' </summary>
	Public Sub DispathRESET()
		myDataDistribution.HandleResetMessagePublic()
	End Sub

	''' <summary>
	''' Queues a UI reset message on both of the UI update manager's queues.
	''' </summary>
	Public Sub DispathRESET_UI()
		myDataDistribution.UIUpdateManager.EnqueueMessageToBothQueues(New ResetUIUpdateMessage)
	End Sub

	''' <summary>
	''' Drops every workbook whose dock control no longer has a Bar1.
	''' </summary>
	Private Sub CheckAllWorkbooks()


		' Iterates backwards because RemoveWorkbook takes items out of the list being walked.
		For count = myListOfWorkbooks.Count - 1 To 0 Step -1
			Dim wb As Workbook = myListOfWorkbooks(count)
			If Not wb.WorkbookDockControl.Bar1 Is Nothing Then
			Else
				RemoveWorkbook(wb)
			End If
		Next
	End Sub

	''' <summary>
	''' Forwards the lock to every open workbook; UnlockAllWorkbooks below is its counterpart.
	''' </summary>
	Public Sub LockAllWorkbooks()
		For Each lWorkbook As Workbook In myListOfWorkbooks
			lWorkbook.LockWorkbook()
		Next
	End Sub

	Public Sub UnlockAllWorkbooks()
		For Each lWorkbook As Workbook In myListOfWorkbooks
			lWorkbook.UnlockWorkbook()
		Next
	End Sub
	''' <summary>
	''' Spawns a new Workbook UI
	''' </summary>
	''' <param name="aWindowState">The windowstate(minimised/maximised/normal) of the new workbook</param>
	''' <returns>Returns the worksheet newly created</returns>
	Public Function AddNewWorkbook(aWindowState As FormWindowState) As Workbook
		' The default name is worked out before the new workbook joins myListOfWorkbooks, so it
		' cannot collide with itself.
		Dim nw As New Workbook(Me, GetDefaultWorkbookName(), myListOfWorkbooks, aWindowState, myRand, myDictionaryOfKnownPlugins.Values.ToList, myListOfGlobalFilters)
		' Builds one ribbon tab per plug-in tab, with one ribbon bar per plug-in bar and one
		' button per plug-in button.
		For Each ltab As Desktop.Definitions.PlugInFramework.HHRibbonTab In CustomRibbonTabs
			Dim rti As RibbonTabItem = nw.RibbonControl1.CreateRibbonTab(ltab.TabName, ltab.TabName)
			For Each lbar As Desktop.Definitions.PlugInFramework.HHRibbonBar In ltab.Bars
				Dim rb As RibbonBar = New RibbonBar
				rb.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
				rb.Text = lbar.BarName
				' Plug-in ribbon bars are enabled only while ProjectLoaded is true, following Main's
				' PropertyChanged.
				rb.Enabled = ProjectLoaded
				AddHandler PropertyChanged, Sub(sender, e) If e.PropertyName = NameOf(ProjectLoaded) Then rb.Enabled = ProjectLoaded
				rti.Panel.Controls.Add(rb)
				For Each lbut As Desktop.Definitions.PlugInFramework.HHRibbonButton In lbar.Buttons
					Dim ebut As ButtonItem = New ButtonItem(lbut.ButtonText, lbut.ButtonText)
					ebut.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
					' The tag carries the plug-in command and the owning workbook, so the one
					' shared click handler can run the command for the right workbook.
					ebut.Tag = New RibbonBarPlugInButtonTag With
						{
							.ButtonCklickDelegate = lbut.Command,
							.ParentWorkbook = nw
}
					If lbut.ButtonImage IsNot Nothing Then
						ebut.Image = lbut.ButtonImage
					End If
					AddHandler ebut.Click, AddressOf PlugInRibbonBarHelpers.HandlePlugInRibbonButtonClick
					rb.Items.Add(ebut)
				Next
			Next
		Next

		' These handlers are detached again in RemoveWorkbook.
		AddHandler nw.WorkbookDockControl.WorksheetClosing, AddressOf HandleIWorksheetControlClosing
		AddHandler nw.BeforeWorkbookClose, AddressOf HandleWorkbookClosing
		myListOfWorkbooks.Add(nw)

		If Not myProject Is Nothing Then
			nw.AdvTree1.MultiSelect = True
			nw.AdvTree1.MultiSelectRule = eMultiSelectRule.SameParent
			' With a project open, the workbook tree is registered with the project, starting at
			' index path {0} (the root), and the title uses the project file name without its
			' extension.
			myProject.AddNewTree("Tree1", nw.AdvTree1, New TreeTagContainer(New List(Of Integer) From {0}))
			nw.SetWorkbookName(IO.Path.GetFileNameWithoutExtension(myProject.ProjectName), myProject.ProjectFilePath)
		End If

		' Replays the last software state message so a workbook opened later shows the same state
		' as the others.
		If Not myLastSoftwareStateMessage Is Nothing Then
			nw.UpdateSoftwareState(myLastSoftwareStateMessage)
		End If

		' Track status and session info are pushed to every workbook, not only the new one.
		For Each lWorkbook As Workbook In myListOfWorkbooks
			lWorkbook.HandleRaceStatusChange(myCurrentTrackStatus)
		Next

		For Each lWorkbook As Workbook In myListOfWorkbooks
			lWorkbook.UpdateSessionInfo(RaceStatusString)
		Next

		nw.Show()
		Return nw
	End Function

	''' <summary>
	''' Returns "Workbook n" for the smallest n from 1 upward that no open workbook uses; for
	''' example, with "Workbook 1" and "Workbook 3" open it returns "Workbook 2".
	''' </summary>
	Public Function GetDefaultWorkbookName() As String
		Dim count As Integer = 1
		Dim duplicate As Boolean = False
		While (True)
			duplicate = False
			For Each lw In myListOfWorkbooks
				If lw.WorkbookName = "Workbook " & count Then duplicate = True
			Next
			If duplicate = True Then
				count += 1
			Else
				Exit While
			End If
		End While
		Return "Workbook " & count
	End Function

	''' <summary>
	''' Once the timer expires, the next workbook close shows the layout prompt again.
	''' </summary>
	Private Sub WorkbookCloseTimerExpired()
		myWorkbookCloseTimer.Stop()
		myWorkbookCloseTimerActive = False
	End Sub

	''' <summary>
	''' Asks about saving the layout only when no close timer is running, the application is not
	''' exiting and no layout is loading, so workbooks closed in quick succession prompt only once.
	''' </summary>
	Public Sub HandleWorkbookClosing(sender As Object, e As FormClosingEventArgs)
		If myWorkbookCloseTimerActive = False And isExitApplication = False And myIsLoadingLayout = False Then
			If SaveLayoutForPersistance() = vbCancel Then
				' Cancel keeps the workbook open and returns before it is removed from the list.
				e.Cancel = True
				Return
			End If
			myWorkbookCloseTimer.Start()
			myWorkbookCloseTimerActive = True
		End If
		Dim w As Workbook = CType(sender, Workbook)

		RemoveWorkbook(w)
		' Closing the last workbook closes the application, except while a layout is being loaded,
		' when workbooks are closed and reopened on purpose.
		If myIsLoadingLayout = False Then
			If myListOfWorkbooks.Count = 0 Then
				CloseSoftware()
			End If
		End If

	End Sub

	''' <summary>
	''' Saves settings, the recent-project list and any open project, then cleans old replays before
	''' exiting.
	''' </summary>
	Public Sub CloseSoftware()
		My.Settings.Save()
		SaveMRUProjectList()
		If Not myProject Is Nothing Then
			SaveAndCloseProject()
		End If
		Try
			'Delete old replays
			Dim dirInfo As New IO.DirectoryInfo(BrivoVik.Core.ApiHelpers.ReplayRepoPath)
			Dim di() As IO.DirectoryInfo = dirInfo.GetDirectories
			Dim dtNow As DateTime = DateTime.Now
			For Each diItem As IO.DirectoryInfo In di
				' TimeSpan.Days counts whole days, so a folder created 7 days 23 hours ago gives 7
				' and is kept; only folders whose whole-day count is above 7 are deleted.
				If (dtNow - diItem.CreationTime).Days > 7 Then
					IO.Directory.Delete(diItem.FullName, True)
				End If
			Next
		Catch ex As Exception
			logger.Debug(ex, "{9A3D41E1-3000-4685-B3E4-5DF6679A9447}", "Error trying to clean replay files")

		End Try
		Application.Exit()
	End Sub

	''' <summary>
	''' With a layout loaded it remembers that layout and asks whether to re-save it; otherwise it
	''' writes the current workbooks to PersistLayout.lay in the app data folder.
	''' </summary>
	Public Function SaveLayoutForPersistance() As DialogResult
		If IsLayoutLoaded Then
			Dim path As String = myProject.GetItemProjectPath("Tree1", CurrentLayout)
			My.Settings.LastLayoutProjectPath = path
			My.Settings.LastLayoutName = CurrentLayout.Name
			Select Case HandleShowMessageBoxToUser("Would you like to re-save your current layout?" & Environment.NewLine & Environment.NewLine &
														   "Selecting Yes will save the exact layout configuration you currently have showing on your screen(s) to the layout profile that is currently active. This will be the layout that is currently in bold text under Layouts in the Project Tree." & Environment.NewLine & Environment.NewLine &
														   "Selecting No will discard any changes to the active layout you have made since last saving this layout.",
						"Save layout?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
				' Yes saves and then falls through to return OK; callers such as
				' HandleWorkbookClosing act only on Cancel.
				Case DialogResult.Yes
					SaveCurrentLayout()
				Case DialogResult.No
					Return DialogResult.No
				Case DialogResult.Cancel
					Return DialogResult.Cancel
			End Select
		Else
			' Clearing the remembered layout here means the persisted file, not a project layout,
			' describes the last screen state.
			My.Settings.LastLayoutProjectPath = ""
			My.Settings.LastLayoutName = ""
			' CreateDirectory does nothing when the folder already exists, so the Save call below
			' always has a folder to write into.
			IO.Directory.CreateDirectory(Globals.APP_DATA_FOLDER)
			Dim persistLayout As New LayoutProjectObject(BuildListOfWorkbookInformation)
			persistLayout.Save(Globals.APP_DATA_FOLDER & "PersistLayout.lay")
		End If
		Return DialogResult.OK
	End Function

	''' <summary>
	''' Removes the workbook from the list, closes its tabs and detaches the handlers added in
	''' AddNewWorkbook, so it no longer calls back into Main.
	''' </summary>
	Public Sub RemoveWorkbook(aWorkbook As Workbook)
		myListOfWorkbooks.Remove(aWorkbook)
		aWorkbook.CloseAllTabs()
		RemoveHandler aWorkbook.WorkbookDockControl.WorksheetClosing, AddressOf HandleIWorksheetControlClosing
		RemoveHandler aWorkbook.BeforeWorkbookClose, AddressOf HandleWorkbookClosing
	End Sub

	''' <summary>
	''' Snapshots the open workbooks before the dialog; if the item is added, that layout becomes
	''' the only one marked ActiveLayout, otherwise CurrentLayout is reset to Nothing.
	''' </summary>
	Public Sub AddNewLayoutToProject()
		CurrentLayout = New LayoutProjectObject(BuildListOfWorkbookInformation)
		If AddItemToTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "LayoutRootNode"), "New Layout", CurrentLayout, False) Then
			myProject.ClearActiveNodes("Tree1", myProject.GetFolderNodeById("Tree1", "LayoutRootNode"), "ActiveLayout")
			Dim newLayoutNode As Node = myProject.GetNodeItem(CurrentLayout)
			If Not newLayoutNode Is Nothing Then myProject.SetNodeAsActive("Tree1", newLayoutNode, "ActiveLayout")
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentLayoutName"))
		Else
			CurrentLayout = Nothing
		End If
	End Sub

	''' <summary>
	''' Captures each open workbook's name, window state, position, size, splitter state, dock
	''' definition and ID, in list order.
	''' </summary>
	Private Function BuildListOfWorkbookInformation() As List(Of WorkbookInformation)
		Dim output As New List(Of WorkbookInformation)
		For Each lWorkbook As Workbook In myListOfWorkbooks
			output.Add(New WorkbookInformation(lWorkbook.WorkbookName, lWorkbook.WindowState, lWorkbook.Location,
								lWorkbook.Size, lWorkbook.ExpandableSplitter1.Expanded,
								lWorkbook.ExpandableSplitter1.SplitPosition, lWorkbook.WorkbookDockControl.DotNetBarManager1.Definition,
								lWorkbook.WorkbookID))
		Next
		Return output
	End Function

	''' <summary>
	''' Does nothing when no layout is current; otherwise it writes the current workbooks into that
	''' layout and saves the layout item to the project.
	''' </summary>
	Public Sub SaveCurrentLayout()
		If Not CurrentLayout Is Nothing Then
			Dim listOfWorkbookInfo As List(Of WorkbookInformation) = BuildListOfWorkbookInformation()

			' When the layout lists workbooks that are no longer open, the user chooses: Yes goes
			' through UpdateListOfWorkbookInformation, No replaces the list with only the open
			' workbooks, and Cancel saves nothing.
			If WorkbooksHaveBeenClosed(listOfWorkbookInfo, CurrentLayout.ListOfWorkbookInformation) Then
				'one or more workbooks have been closed, but present in the layout project
				Select Case HandleShowMessageBoxToUser("Workbooks from this layout have been closed already, would you like to keep the old workbooks in your layout?",
									"Keep old workbooks?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
					Case DialogResult.Cancel
						Return
					Case DialogResult.Yes
						CurrentLayout.UpdateListOfWorkbookInformation(listOfWorkbookInfo)
					Case DialogResult.No
						CurrentLayout.SetListOfWorkbookInformation(listOfWorkbookInfo)
				End Select
			Else
				CurrentLayout.SetListOfWorkbookInformation(listOfWorkbookInfo)
			End If
			' The layout item is saved to the project by its InMemoryID.
			myProject.Save("Tree1", CurrentLayout.InMemoryID)
		End If
	End Sub

#End Region

End Class
