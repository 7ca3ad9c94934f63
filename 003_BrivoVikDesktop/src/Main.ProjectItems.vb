' Manages the project tree for the main window: it seeds default items, loads typed project items
' from named folders of the "Tree1" tree into in-memory lists, and saves or closes the project.
' Loaders read a folder's items with OpenAllChildren or OpenItem, keep only the expected type, and
' store them in myListOf* lists. Car items are also turned into CarDataItem objects through
' myDataDistribution. The open and add pickers show a deep copy of a folder in
' AddNewItemToTreeForm and register it as a temporary "Tree1" tree. They map the chosen index path
' back to the real tree, then remove the temporary tree. Close paths stop the autosave timer,
' release resources, clear every list, raise PropertyChanged("ProjectLoaded") and restart the
' timer.
Imports DevComponents.AdvTree
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

Partial Public Class Main
    Implements BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "UI related variables"

#End Region

#Region "Project related variables"

#End Region

    ''' <summary>
    ''' Makes sure the project has a championship, an active track and the five tyre manufacturers.
    ''' Existing tree nodes are reused; missing ones are created with the given defaults.
    ''' </summary>
    Private Sub AddDefaultItems()
        AddDefaultChampionshipProjectItems(myProject)

        'Next, Make sure that we have the `Default Track` Project Item
        Dim xBasicTracks As DevComponents.AdvTree.NodeCollection = myProject.GetFolderNodeById("Tree1", "TrackProjItems").Nodes
        ' When the track folder already holds nodes, the first one is activated. A project that
        ' has several tracks therefore always starts with the one at index 0.
        If xBasicTracks IsNot Nothing AndAlso xBasicTracks.Count > 0 Then
            ActivateTrack(xBasicTracks.Item(0))
        Else
            ' A fresh project has no track yet, so a default one is built from the data
            ' distribution's timing line list. It is added under the track folder and then
            ' activated, so a track is active on either branch.
            Dim xNewItem As New TrackProjectItem(myDataDistribution.GetTrackInfoTimingLineList, False)
            Dim xNewNode = myProject.AddNewItem("Tree1", myProject.GetFolderNodeById("Tree1", "TrackProjItems"), "Default Track", xNewItem, False, False)

            ActivateTrack(xNewNode)
        End If


        ' Each flag records whether a node with that exact text already sits directly under the
        ' tyre manufacturer folder. Only those names are checked; other nodes are ignored.
        Dim xOriginalTyreManus As Boolean = False
        Dim xMichelinTyreManus As Boolean = False
        Dim xGoodyearTyreManus As Boolean = False
        Dim xPirelliTyreManus As Boolean = False
        Dim xFirestoneTyreManus As Boolean = False
        For Each xTyreManuNode As DevComponents.AdvTree.Node In myProject.GetFolderNodeById("Tree1", "TyreManu").Nodes
            If xTyreManuNode.Text = "DUNLOP" Then xOriginalTyreManus = True
            If xTyreManuNode.Text = "MICHELIN" Then xMichelinTyreManus = True
            If xTyreManuNode.Text = "GOODYEAR" Then xGoodyearTyreManus = True
            If xTyreManuNode.Text = "PIRELLI" Then xPirelliTyreManus = True
            If xTyreManuNode.Text = "FIRESTONE" Then xFirestoneTyreManus = True
        Next
        ' Each manufacturer item is built and appended to myListOfTyreManufacturers whether or not
        ' the tree already had a node with that name. Only when the flag is False is this same
        ' instance also stored in the tree. For example, if "DUNLOP" already exists, the list gets
        ' the new Gold instance and the tree keeps its existing node.
        Dim xOriginalTyre As New TyreManufacturerItem("DUNLOP", Color.Gold, myDataDistribution.UIUpdateManager)
        If xOriginalTyreManus = False Then myProject.AddNewItem("Tree1", myProject.GetFolderNodeById("Tree1", "TyreManu"), "DUNLOP", xOriginalTyre, False, False)
        myListOfTyreManufacturers.Add(xOriginalTyre)

        Dim xFirestoneTyre As New TyreManufacturerItem("FIRESTONE", Color.DarkRed, myDataDistribution.UIUpdateManager)
        If xFirestoneTyreManus = False Then myProject.AddNewItem("Tree1", myProject.GetFolderNodeById("Tree1", "TyreManu"), "FIRESTONE", xFirestoneTyre, False, False)
        myListOfTyreManufacturers.Add(xFirestoneTyre)

        Dim xGoodyearTyre As New TyreManufacturerItem("GOODYEAR", Color.Yellow, myDataDistribution.UIUpdateManager)
        If xGoodyearTyreManus = False Then myProject.AddNewItem("Tree1", myProject.GetFolderNodeById("Tree1", "TyreManu"), "GOODYEAR", xGoodyearTyre, False, False)
        myListOfTyreManufacturers.Add(xGoodyearTyre)

        Dim xMichelinTyre As New TyreManufacturerItem("MICHELIN", Color.Blue, myDataDistribution.UIUpdateManager)
        If xMichelinTyreManus = False Then myProject.AddNewItem("Tree1", myProject.GetFolderNodeById("Tree1", "TyreManu"), "MICHELIN", xMichelinTyre, False, False)
        myListOfTyreManufacturers.Add(xMichelinTyre)

        Dim xPirelliTyre As New TyreManufacturerItem("PIRELLI", Color.Red, myDataDistribution.UIUpdateManager)
        If xPirelliTyreManus = False Then myProject.AddNewItem("Tree1", myProject.GetFolderNodeById("Tree1", "TyreManu"), "PIRELLI", xPirelliTyre, False, False)
        myListOfTyreManufacturers.Add(xPirelliTyre)
    End Sub

    ''' <summary>
    ''' Opens every project object under the car configuration folder, wires the car items to the
    ''' shared tyre list, and builds one CarDataItem per car. Tyre manufacturers must already be in
    ''' myListOfTyreManufacturers, because SetTyreManufacturer runs against that list here.
    ''' </summary>
    Private Sub LoadAllCarProjectItems()
        Dim xCarProjects As New List(Of BeldeVel.ProjectFramework.Definitions.IProjectObject)
        myProject.OpenAllChildren("Tree1", myProject.GetFolderNodeById("Tree1", "CarConfig"), xCarProjects)

        For Each xProjectItem As BeldeVel.ProjectFramework.Definitions.IProjectObject In xCarProjects
            If TypeOf xProjectItem Is CarProjectItem Then
                Dim xCarProjItem As CarProjectItem = CType(xProjectItem, CarProjectItem)
                myListOfCarProjectItems.Add(xCarProjItem)
                ' The car item receives the shared list reference, not a copy. Later changes to
                ' myListOfTyreManufacturers, such as Clear on close, are therefore visible to
                ' every car item.
                xCarProjItem.TyreManufacturerList = myListOfTyreManufacturers
                xCarProjItem.SetTyreManufacturer()

                AddHandler xCarProjItem.TyreManufacturerChanged, AddressOf HandleCarProjectItemTyreManufacturerChanged
            End If
        Next

        ' This second pass walks all of myListOfCarProjectItems, not just the items opened above.
        ' Any car items already in the list before this call would get another CarDataItem.
        For Each xCarProjItem As CarProjectItem In myListOfCarProjectItems
            ' CurrentCategoryID is passed for two separate parameters. The line and marker
            ' settings are bundled into a CarDataItemInitializationObject.
            Dim xNewItem As BrivoVik.Core.CarDataItem = myDataDistribution.GetNewCar(xCarProjItem.CarID, xCarProjItem.CarNumber, xCarProjItem.CurrentCategoryID, xCarProjItem.CurrentCategoryID, xCarProjItem.TeamName, xCarProjItem.CarMake, myDataDistribution.CurrentSessionID, xCarProjItem.CarColor, xCarProjItem.IsCustomCategory, xCarProjItem.CarReportName, xCarProjItem.LineStyle, New BrivoVik.Core.CarDataItemInitializationObject(xCarProjItem.LineWidth, xCarProjItem.MarkerColour, xCarProjItem.MarkerSize, xCarProjItem.MarkerStyle))
            For Each xDriverProjItem As DriverProjectItem In xCarProjItem.ListOfDrivers
                ' The driver's ID is passed in two positions, and the first argument is an empty
                ' string. The car's ID and the current session ID link the driver data item to its
                ' car and session.
                xNewItem.AddDriver(New BrivoVik.Core.DriverDataItem("", xDriverProjItem.ID, xDriverProjItem.Colour, xDriverProjItem.ID, xDriverProjItem.LineStyle, myDataDistribution.UIUpdateManager, myDataDistribution.DbInbox, xCarProjItem.CarID, myDataDistribution.CurrentSessionID, myDataDistribution.StatsSettingsContainer, xDriverProjItem.DriverCategorisation, False))
                ' The saved driver options are pushed as a DriverOptionsUIUpdateMessage to both UI
                ' update queues. Views then pick up the driver's styling, driving time limits and
                ' activation state from the project file.
                myDataDistribution.UIUpdateManager.EnqueueMessageToBothQueues(New DriverOptionsUIUpdateMessage(xCarProjItem.CarID, xDriverProjItem.ID, xDriverProjItem.DriverCategorisation, xDriverProjItem.LineStyle, xDriverProjItem.LineWidth, xDriverProjItem.Colour, xDriverProjItem.ReportName, xDriverProjItem.MaxDrivingTimeHours, xDriverProjItem.MinDrivingTimeHours, xDriverProjItem.MarkerStyle, xDriverProjItem.MarkerSize, xDriverProjItem.MarkerColour, xDriverProjItem.IsActivated))
            Next
            myListOfAllCarDataItems.Add(xNewItem)
        Next
    End Sub

    ''' <summary>
    ''' Keeps each CategoryProjectItem under the category folder and registers its name and colour
    ''' with the data distribution. Objects of any other type are skipped.
    ''' </summary>
    Private Sub LoadAllCategoryProjectItems()
        Dim xCategoryProjects As New List(Of BeldeVel.ProjectFramework.Definitions.IProjectObject)
        myProject.OpenAllChildren("Tree1", myProject.GetFolderNodeById("Tree1", "CategoryConfig"), xCategoryProjects)

        For Each xProjectItem As BeldeVel.ProjectFramework.Definitions.IProjectObject In xCategoryProjects
            If TypeOf xProjectItem Is CategoryProjectItem Then
                myListOfCategoryProjectItems.Add(CType(xProjectItem, CategoryProjectItem))
                myDataDistribution.AddCategory(CType(xProjectItem, CategoryProjectItem).CategoryName, CType(xProjectItem, CategoryProjectItem).CategoryColor)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the immediate child nodes of the tyre manufacturer folder are opened, one at a time
    ''' with OpenItem. Nodes whose object is not a TyreManufacturerItem are skipped.
    ''' </summary>
    Private Sub LoadAllTyreManufacturerProjectItems()
        For Each n As DevComponents.AdvTree.Node In myProject.GetFolderNodeById("Tree1", "TyreManu").Nodes
            Dim xTyreManProjectItem As BeldeVel.ProjectFramework.Definitions.IProjectObject = myProject.OpenItem(n)
            If TypeOf xTyreManProjectItem Is TyreManufacturerItem Then
                myListOfTyreManufacturers.Add(CType(xTyreManProjectItem, TyreManufacturerItem))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects session items under the sessions folder. IsAssignableFrom also accepts subclasses
    ''' of SessionProjectItem, and the explicit IsNot Nothing check skips null entries before
    ''' GetType is called on them.
    ''' </summary>
    Private Sub LoadAllSessionProjectItems()
        Dim xSessionProjects As New List(Of BeldeVel.ProjectFramework.Definitions.IProjectObject)
        myProject.OpenAllChildren("Tree1", myProject.GetFolderNodeById("Tree1", "Sessions"), xSessionProjects)

        For Each xProjectItem As BeldeVel.ProjectFramework.Definitions.IProjectObject In xSessionProjects
            If xProjectItem IsNot Nothing AndAlso GetType(SessionProjectItem).IsAssignableFrom(xProjectItem.GetType()) Then
                myListOfSessionProjectItems.Add(CType(xProjectItem, SessionProjectItem))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gathers FilterObject instances from the car filters folder into myListOfGlobalFilters. Items
    ''' of other types are skipped.
    ''' </summary>
    Private Sub LoadAllFilterObjects()
        Dim xFilters As New List(Of BeldeVel.ProjectFramework.Definitions.IProjectObject)
        myProject.OpenAllChildren("Tree1", myProject.GetFolderNodeById("Tree1", "CarFilters"), xFilters)

        For Each xProjectItem As BeldeVel.ProjectFramework.Definitions.IProjectObject In xFilters
            If TypeOf xProjectItem Is BrivoVik.WinFormsControls.Filtering.FilterObject Then
                myListOfGlobalFilters.Add(CType(xProjectItem, BrivoVik.WinFormsControls.Filtering.FilterObject))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does nothing when no project is loaded. If SaveProject returns False, an error dialog is
    ''' shown and the project stays open.
    ''' </summary>
    Public Sub SaveProjectAndAll()
        If myProject IsNot Nothing Then
            If Not myProject.SaveProject() Then
                MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.", "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tears the project down and saves it in between, then resets all project-derived state so a
    ''' new project can be loaded. The autosave timer is stopped first so it cannot save while the
    ''' project is half closed. It is restarted at the end even when no project was loaded or an
    ''' exception was caught.
    ''' </summary>
    Public Sub SaveAndCloseProject()
        mySaveProjectTimer.Stop()
        Try
            If myProject IsNot Nothing Then
                myDataDistribution.EndCommunication()
                myDataDistribution.DisconnectDatabase()

                ' The workbook that is current is kept open with its tabs cleared, and every other
                ' workbook is closed. Iterating from the end keeps the indices valid if closing a
                ' workbook removes it from myListOfWorkbooks.
                Dim lKeptWorkbook As Workbook = GetCurrentWorkbook()
                For i As Integer = myListOfWorkbooks.Count - 1 To 0 Step -1
                    myListOfWorkbooks(i).CloseProject()
                    If myListOfWorkbooks(i) IsNot lKeptWorkbook Then
                        myListOfWorkbooks(i).Close()
                    Else
                        myListOfWorkbooks(i).CloseAllTabs()
                    End If
                Next

                CurrentLayout = Nothing

                ' All open items are closed before SaveProject runs, and the save happens before
                ' Destructor releases the project.
                myProject.CloseAll()

                If Not myProject.SaveProject() Then
                    MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.", "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

                myProject.Destructor()
                myProject = Nothing


                ' The event is raised after myProject is set to Nothing. Listeners that check the
                ' "ProjectLoaded" state therefore already see that no project is loaded.
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ProjectLoaded"))

                myDataDistribution.ClearUserDefinedTrackInformation()
                ResetDataDistribution()

                ' The lists are cleared only after the project is gone, so the next load starts
                ' from empty lists.
                myListOfTyreManufacturers.Clear()
                myListOfCategoryProjectItems.Clear()
                myListOfSessionProjectItems.Clear()

                ' Car item handlers are detached before the list is cleared. Otherwise the
                ' released items would still call back into this form.
                For Each xCarProjItem As CarProjectItem In myListOfCarProjectItems
                    RemoveHandler xCarProjItem.CurrentCategoryChanged, AddressOf HandleCarProjectItemCurrentCategoryChanged
                Next
                myListOfCarProjectItems.Clear()

                myListOfAllCarDataItems.Clear()

                ' Clearing the form's tree removes the closed project's nodes from the display.
                myMainTree.Nodes.Clear()
            End If
        Catch ex As Exception
            ' Any exception is logged and swallowed, so the steps after the failing one are
            ' skipped. Execution still reaches the timer restart.
            logger.Error(ex, "{26FD84B9-D37D-478A-AC3A-AD011524F913}", "Error saving and closing a project")
        End Try
        mySaveProjectTimer.Start()
    End Sub

    ''' <summary>
    ''' Follows the same teardown order as SaveAndCloseProject but never calls SaveProject. Unsaved
    ''' changes are dropped when CloseAll and Destructor run.
    ''' </summary>
    Public Sub CloseProject()
        mySaveProjectTimer.Stop()
        Try
            If myProject IsNot Nothing Then
                myDataDistribution.EndCommunication()
                myDataDistribution.DisconnectDatabase()

                Dim lKeptWorkbook As Workbook = GetCurrentWorkbook()
                For i As Integer = myListOfWorkbooks.Count - 1 To 0 Step -1
                    myListOfWorkbooks(i).CloseProject()
                    If myListOfWorkbooks(i) IsNot lKeptWorkbook Then
                        myListOfWorkbooks(i).Close()
                    Else
                        myListOfWorkbooks(i).CloseAllTabs()
                    End If
                Next

                CurrentLayout = Nothing

                myProject.CloseAll()
                myProject.Destructor()
                myProject = Nothing

                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ProjectLoaded"))

                myDataDistribution.ClearUserDefinedTrackInformation()
                ResetDataDistribution()

                myListOfTyreManufacturers.Clear()
                myListOfCategoryProjectItems.Clear()
                myListOfSessionProjectItems.Clear()

                For Each xCarProjItem As CarProjectItem In myListOfCarProjectItems
                    RemoveHandler xCarProjItem.CurrentCategoryChanged, AddressOf HandleCarProjectItemCurrentCategoryChanged
                Next
                myListOfCarProjectItems.Clear()

                myListOfAllCarDataItems.Clear()

                myMainTree.Nodes.Clear()
            End If
        Catch ex As Exception
            ' Logs with the same identifier and message as the save-and-close path.
            logger.Error(ex, "{26FD84B9-D37D-478A-AC3A-AD011524F913}", "Error saving and closing a project")
        End Try
        mySaveProjectTimer.Start()
    End Sub

    ''' <summary>
    ''' Returns False when any workbook already has a tab for aProjectObject; that workbook and tab
    ''' are brought to the front instead of opening a duplicate. Otherwise the control is registered
    ''' in myListOfWorksheetObjects and True tells the caller to proceed.
    ''' </summary>
    Public Function InitializeIWorksheetControl(aWorksheetControl As BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl, aProjectObject As BeldeVel.ProjectFramework.Definitions.IProjectObject) As Boolean
        For Each xWorkbook As Workbook In myListOfWorkbooks
            If xWorkbook.GetProjectObjectTabIndex(aProjectObject) >= 0 Then
                xWorkbook.BringToFront()
                xWorkbook.BringTabToFront(aProjectObject)
                Return False
            End If
        Next
        myListOfWorksheetObjects.Add(aWorksheetControl)
        Return True
    End Function

    ''' <summary>
    ''' Undoes the registration made by InitializeIWorksheetControl. It also clears the wizard
    ''' reference when the closing control is the new-project wizard, so a later wizard can be
    ''' created.
    ''' </summary>
    Private Sub HandleIWorksheetControlClosing(sender As BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl)
        myListOfWorksheetObjects.Remove(sender)
        If sender Is myNewProjectWizard Then myNewProjectWizard = Nothing
        DeInitializeControl(sender)
    End Sub

    ''' <summary>
    ''' Lets the user pick a node under the car configuration folder and returns the matching node
    ''' of the real tree, without opening its object. Returns Nothing when no project is loaded or
    ''' the dialog is cancelled.
    ''' </summary>
    Public Function OpenCarProjectItemFromTree() As DevComponents.AdvTree.Node
        If myProject Is Nothing Then Return Nothing

        ' The index list records the folder's position in the tree. The dialog's copy can then be
        ' mapped back to the same place in the real project tree.
        Dim xListNodeIndexer As List(Of Integer) = BrivoVik.ProjectFramework.ProjectUtilities.GenerateNodeIndexList(myProject.GetFolderNodeById("Tree1", "CarConfig"))
        ' The dialog gets a deep copy, so expanding or selecting nodes in it does not change the
        ' real project tree.
        Dim xAddNewItemToTreeForm As AddNewItemToTreeForm = New AddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "CarConfig").DeepCopy, "", xListNodeIndexer, AddNewItemToTreeForm.FormType.OpenItem, "Open Item")
        If xAddNewItemToTreeForm.tre_MainTree.Nodes.Count > 0 Then
            xAddNewItemToTreeForm.tre_MainTree.Nodes(0).Expanded = True
        End If

        ' The dialog's tree is registered under "Tree1" for as long as the dialog is shown. The
        ' TreeTagContainer carries the index list that relates it to the real tree.
        myProject.AddNewTreeWithoutCopy("Tree1", xAddNewItemToTreeForm.tre_MainTree, New BrivoVik.ProjectFramework.TreeTagContainer(xListNodeIndexer))

        Dim xReturnNode As DevComponents.AdvTree.Node = Nothing
        If xAddNewItemToTreeForm.ShowDialog() = DialogResult.OK Then
            ' The index path chosen in the dialog is resolved against the main "Tree1" tree, so
            ' the returned node belongs to the project, not to the copy.
            xReturnNode = BrivoVik.ProjectFramework.ProjectUtilities.GetTreeNodeFromIndexList(myProject.GetProjectTreeByName("Tree1").MainTree, xAddNewItemToTreeForm.IndexListForNewNode)
        End If

        ' The temporary tree is removed whether or not the user confirmed.
        myProject.RemoveTree("Tree1", xAddNewItemToTreeForm.tre_MainTree)
        Return xReturnNode
    End Function

    ''' <summary>
    ''' Looks up the folder by ID and hands it to the node overload. It returns Nothing when there
    ''' is no project or no folder with that ID.
    ''' </summary>
    Private Function OpenItemFromTreeUsingAddNewItemToTreeForm(aRootNodeID As String) As BeldeVel.ProjectFramework.Definitions.IProjectObject
        If myProject Is Nothing Then Return Nothing

        Dim xRootNode As DevComponents.AdvTree.Node = myProject.GetFolderNodeById("Tree1", aRootNodeID)
        If xRootNode Is Nothing Then Return Nothing

        Return OpenItemFromTreeUsingAddNewItemToTreeForm(xRootNode)
    End Function

    ''' <summary>
    ''' Shows the open-item dialog over a copy of aRootNode and opens the project object at the
    ''' chosen position. Returns Nothing on cancel or when the chosen path does not resolve to a
    ''' node.
    ''' </summary>
    Private Function OpenItemFromTreeUsingAddNewItemToTreeForm(aRootNode As DevComponents.AdvTree.Node) As BeldeVel.ProjectFramework.Definitions.IProjectObject
        If myProject Is Nothing Then Return Nothing

        Dim xReturnValue As BeldeVel.ProjectFramework.Definitions.IProjectObject = Nothing
        Dim xListNodeIndexer As List(Of Integer) = BrivoVik.ProjectFramework.ProjectUtilities.GenerateNodeIndexList(aRootNode)
        Dim xAddNewItemToTreeForm As AddNewItemToTreeForm = New AddNewItemToTreeForm(aRootNode.DeepCopy, "", xListNodeIndexer, AddNewItemToTreeForm.FormType.OpenItem, "Open Item")
        If xAddNewItemToTreeForm.tre_MainTree.Nodes.Count > 0 Then
            xAddNewItemToTreeForm.tre_MainTree.Nodes(0).Expanded = True
        End If

        myProject.AddNewTreeWithoutCopy("Tree1", xAddNewItemToTreeForm.tre_MainTree, New BrivoVik.ProjectFramework.TreeTagContainer(xListNodeIndexer))

        If xAddNewItemToTreeForm.ShowDialog() = DialogResult.OK Then
            Dim xNewNode As DevComponents.AdvTree.Node = BrivoVik.ProjectFramework.ProjectUtilities.GetTreeNodeFromIndexList(myProject.GetProjectTreeByName("Tree1").MainTree, xAddNewItemToTreeForm.IndexListForNewNode)
            ' The unresolved path returns early, so the temporary tree is removed here as well as
            ' at the common exit.
            If xNewNode Is Nothing Then
                myProject.RemoveTree("Tree1", xAddNewItemToTreeForm.tre_MainTree)
                Return Nothing
            Else
                xReturnValue = myProject.OpenItem(xNewNode)
            End If
        End If

        myProject.RemoveTree("Tree1", xAddNewItemToTreeForm.tre_MainTree)
        Return xReturnValue
    End Function

    ''' <summary>
    ''' Works like the node overload, but first runs checkNodeVisibility over the copied subtree.
    ''' The dialog can then hide nodes without touching the real tree. The copied root itself is not
    ''' passed to the callback, only its descendants.
    ''' </summary>
    Private Function OpenItemFromTreeUsingAddNewItemToTreeForm(aRootNode As DevComponents.AdvTree.Node, checkNodeVisibility As Action(Of DevComponents.AdvTree.Node)) As BeldeVel.ProjectFramework.Definitions.IProjectObject
        If myProject Is Nothing Then Return Nothing

        Dim xReturnValue As BeldeVel.ProjectFramework.Definitions.IProjectObject = Nothing
        Dim xListNodeIndexer As List(Of Integer) = BrivoVik.ProjectFramework.ProjectUtilities.GenerateNodeIndexList(aRootNode)
        Dim xNode As DevComponents.AdvTree.Node = aRootNode.DeepCopy
        For Each node As DevComponents.AdvTree.Node In xNode.Nodes
            RecursivelyCheckNode(node, checkNodeVisibility)
        Next
        Dim xAddNewItemToTreeForm As AddNewItemToTreeForm = New AddNewItemToTreeForm(xNode, "", xListNodeIndexer, AddNewItemToTreeForm.FormType.OpenItem, "Open Item")
        If xAddNewItemToTreeForm.tre_MainTree.Nodes.Count > 0 Then
            xAddNewItemToTreeForm.tre_MainTree.Nodes(0).Expanded = True
        End If

        myProject.AddNewTreeWithoutCopy("Tree1", xAddNewItemToTreeForm.tre_MainTree, New BrivoVik.ProjectFramework.TreeTagContainer(xListNodeIndexer))

        If xAddNewItemToTreeForm.ShowDialog() = DialogResult.OK Then
            Dim xNewNode As DevComponents.AdvTree.Node = BrivoVik.ProjectFramework.ProjectUtilities.GetTreeNodeFromIndexList(myProject.GetProjectTreeByName("Tree1").MainTree, xAddNewItemToTreeForm.IndexListForNewNode)
            If xNewNode Is Nothing Then
                myProject.RemoveTree("Tree1", xAddNewItemToTreeForm.tre_MainTree)
                Return Nothing
            Else
                xReturnValue = myProject.OpenItem(xNewNode)
            End If
        End If

        myProject.RemoveTree("Tree1", xAddNewItemToTreeForm.tre_MainTree)
        Return xReturnValue
    End Function

    ''' <summary>
    ''' Calls the callback on a node, then descends only if the node is still visible afterwards.
    ''' For example, if the callback hides a folder, none of its children are checked, and they stay
    ''' hidden with it.
    ''' </summary>
    Private Sub RecursivelyCheckNode(node As DevComponents.AdvTree.Node, checkNodeVisibility As Action(Of DevComponents.AdvTree.Node))
        checkNodeVisibility.Invoke(node)

        If node.Visible = True Then
            For Each linkedNode As DevComponents.AdvTree.Node In node.Nodes
                RecursivelyCheckNode(linkedNode, checkNodeVisibility)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Entry point for adding an item of a given type under a folder found by ID. It does nothing
    ''' when no project is loaded or the folder is missing, and it always asks for the new item to
    ''' be opened afterwards.
    ''' </summary>
    Public Sub AddNewProjectItem(aRootNodeID As String, aDefaultName As String, anObjectType As Type)
        If myProject Is Nothing Then Exit Sub

        Dim xRootNode As DevComponents.AdvTree.Node = myProject.GetFolderNodeById("Tree1", aRootNodeID)
        If xRootNode Is Nothing Then Return

        AddItemToTreeUsingAddNewItemToTreeForm(xRootNode, aDefaultName, anObjectType, True)
    End Sub

    ''' <summary>
    ''' Asks the user for a parent location and a name, then creates a new item of anObjectType
    ''' there. Returns the new node, or Nothing on cancel or an unresolved path.
    ''' </summary>
    Private Function AddItemToTreeUsingAddNewItemToTreeForm(aRootNode As DevComponents.AdvTree.Node, aDefaultName As String, anObjectType As Type, openItemAfterLoad As Boolean) As DevComponents.AdvTree.Node
        If myProject Is Nothing Then Return Nothing

        Dim xListNodeIndexer As List(Of Integer) = BrivoVik.ProjectFramework.ProjectUtilities.GenerateNodeIndexList(aRootNode)
        Dim xAddNewItemToTreeForm As AddNewItemToTreeForm = New AddNewItemToTreeForm(aRootNode.DeepCopy, aDefaultName, xListNodeIndexer, AddNewItemToTreeForm.FormType.AddNewItem, "Add New Item")
        If xAddNewItemToTreeForm.tre_MainTree.Nodes.Count > 0 Then
            xAddNewItemToTreeForm.tre_MainTree.Nodes(0).Expanded = True
        End If

        myProject.AddNewTreeWithoutCopy("Tree1", xAddNewItemToTreeForm.tre_MainTree, New BrivoVik.ProjectFramework.TreeTagContainer(xListNodeIndexer))

        If xAddNewItemToTreeForm.ShowDialog() = DialogResult.OK Then
            Dim xNewParentNode As DevComponents.AdvTree.Node = BrivoVik.ProjectFramework.ProjectUtilities.GetTreeNodeFromIndexList(myProject.GetProjectTreeByName("Tree1").MainTree, xAddNewItemToTreeForm.IndexListForNewNode)
            If xNewParentNode Is Nothing Then
                myProject.RemoveTree("Tree1", xAddNewItemToTreeForm.tre_MainTree)
                Return Nothing
            Else
                Dim xNewProjectItem As DevComponents.AdvTree.Node = myProject.AddNewItem("Tree1", xNewParentNode, xAddNewItemToTreeForm.NewItemName, anObjectType)
                ' Sorts the new node's parent, so the new item takes its sorted place among its
                ' siblings.
                myProject.SortTreeNodes("Tree1", New BrivoVik.ProjectFramework.ProjectTreeSorter, xNewProjectItem.Parent)
                ' The temporary tree is removed before the worksheet is opened, on this success
                ' path.
                myProject.RemoveTree("Tree1", xAddNewItemToTreeForm.tre_MainTree)

                If openItemAfterLoad = True Then
                    GetCurrentWorkbook.AddWorksheetFromNode(xNewProjectItem)
                End If

                Return xNewProjectItem
            End If
        Else
            myProject.RemoveTree("Tree1", xAddNewItemToTreeForm.tre_MainTree)
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Places an existing project object at a location the user chooses and returns True once it is
    ''' added. Unlike the type overload, it sorts the resolved parent directly and removes the
    ''' temporary tree only after the worksheet is opened.
    ''' </summary>
    Private Function AddItemToTreeUsingAddNewItemToTreeForm(aRootNode As DevComponents.AdvTree.Node, aDefaultName As String, anObject As BeldeVel.ProjectFramework.Definitions.IProjectObject, openItemAfterLoad As Boolean) As Boolean
        If myProject Is Nothing Then Return False

        Dim xListNodeIndexer As List(Of Integer) = BrivoVik.ProjectFramework.ProjectUtilities.GenerateNodeIndexList(aRootNode)
        Dim xAddNewItemToTreeForm As AddNewItemToTreeForm = New AddNewItemToTreeForm(aRootNode.DeepCopy, aDefaultName, xListNodeIndexer, AddNewItemToTreeForm.FormType.AddNewItem, "Add New Item")
        If xAddNewItemToTreeForm.tre_MainTree.Nodes.Count > 0 Then
            xAddNewItemToTreeForm.tre_MainTree.Nodes(0).Expanded = True
        End If

        myProject.AddNewTreeWithoutCopy("Tree1", xAddNewItemToTreeForm.tre_MainTree, New BrivoVik.ProjectFramework.TreeTagContainer(xListNodeIndexer))

        If xAddNewItemToTreeForm.ShowDialog() = DialogResult.OK Then
            Dim xNewParentNode As DevComponents.AdvTree.Node = BrivoVik.ProjectFramework.ProjectUtilities.GetTreeNodeFromIndexList(myProject.GetProjectTreeByName("Tree1").MainTree, xAddNewItemToTreeForm.IndexListForNewNode)
            If xNewParentNode Is Nothing Then
                myProject.RemoveTree("Tree1", xAddNewItemToTreeForm.tre_MainTree)
                Return False
            Else
                Dim xNewProjectItem As DevComponents.AdvTree.Node = myProject.AddNewItem("Tree1", xNewParentNode, xAddNewItemToTreeForm.NewItemName, anObject)
                myProject.SortTreeNodes("Tree1", New BrivoVik.ProjectFramework.ProjectTreeSorter, xNewParentNode)

                If openItemAfterLoad = True Then
                    GetCurrentWorkbook.AddWorksheetFromNode(xNewProjectItem)
                End If
            End If
        Else
            myProject.RemoveTree("Tree1", xAddNewItemToTreeForm.tre_MainTree)
            Return False
        End If

        myProject.RemoveTree("Tree1", xAddNewItemToTreeForm.tre_MainTree)
        Return True
    End Function

#Region "Main menu bar"
    Private Sub AddContextMenusToProjectRootNodes()
    End Sub

    ''' <summary>
    ''' Each context menu handler finds the tree through the menu item's owning ContextMenuStrip and
    ''' its SourceControl, then acts on that tree's selected node. The casts throw if the sender is
    ''' not a ToolStripMenuItem on a ContextMenuStrip shown over an AdvTree. A missing selection is
    ''' passed on as Nothing.
    ''' </summary>
    Public Sub HandleContextMenuOpenItem(sender As Object, e As EventArgs)
        Dim xToolStripMenuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim xContextMenu As ContextMenuStrip = CType(xToolStripMenuItem.Owner, ContextMenuStrip)
        Dim xTree As AdvTree = CType(xContextMenu.SourceControl, DevComponents.AdvTree.AdvTree)

        Dim xSelectedNode As DevComponents.AdvTree.Node = xTree.SelectedNode
        GetCurrentWorkbook.AddWorksheetFromNode(xSelectedNode)
    End Sub
    ''' <summary>
    ''' Activates the track chosen in the tree, the same call AddDefaultItems makes for the first or
    ''' default track.
    ''' </summary>
    Public Sub HandleContextMenuActivateTrack(sender As Object, e As EventArgs)
        Dim xToolStripMenuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim xContextMenu As ContextMenuStrip = CType(xToolStripMenuItem.Owner, ContextMenuStrip)
        Dim xTree As AdvTree = CType(xContextMenu.SourceControl, DevComponents.AdvTree.AdvTree)

        Dim xSelectedNode As DevComponents.AdvTree.Node = xTree.SelectedNode
        ActivateTrack(xSelectedNode)
    End Sub

    ''' <summary>
    ''' Activates the championship at the selected node.
    ''' </summary>
    Public Sub HandleContextMenuActivateChampionship(sender As Object, e As EventArgs)
        Dim xToolStripMenuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim xContextMenu As ContextMenuStrip = CType(xToolStripMenuItem.Owner, ContextMenuStrip)
        Dim xTree As AdvTree = CType(xContextMenu.SourceControl, DevComponents.AdvTree.AdvTree)

        Dim xSelectedNode As DevComponents.AdvTree.Node = xTree.SelectedNode
        ActivateChampionship(xSelectedNode)
    End Sub

    ''' <summary>
    ''' Activates the filter at the selected node.
    ''' </summary>
    Public Sub HandleContextMenuActivateFilter(sender As Object, e As EventArgs)
        Dim xToolStripMenuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim xContextMenu As ContextMenuStrip = CType(xToolStripMenuItem.Owner, ContextMenuStrip)
        Dim xTree As AdvTree = CType(xContextMenu.SourceControl, DevComponents.AdvTree.AdvTree)

        Dim xSelectedNode As DevComponents.AdvTree.Node = xTree.SelectedNode


        ActivateFilter(xSelectedNode)
    End Sub
#End Region

End Class
