' Context-menu handlers for the project tree: each one finds the tree control that opened the menu
' through the menu item's owner strip, takes the selected node or nodes, opens the project item
' behind it through myProject and acts on it. The actions are applying filters, loading layouts,
' connecting or replaying with a championship, managing folders, deleting items, renaming and
' activating sessions. Deletions work in two passes: every clicked node is first mapped to its
' node in the main tree of "Tree1", and only then deleted. Session activation opens a modal
' progress dialog that the background progress and finish callbacks update and close on the UI
' thread through UISyncContext.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Configuration
Imports System.Net.Http
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar.SuperGrid
Imports DevComponents.DotNetBar.SuperGrid.Style
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.UserApplicationData
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.Filtering
Imports BrivoVik.Desktop.Definitions.Identifiers
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.StatusBarMessageTypes
Imports BrivoVik.Desktop.Definitions.UserApplicationData
Imports BrivoVik.ProjectFramework
Imports BrivoVik.StrategySimulation
Imports BrivoVik.WinFormsControls.Filtering
Imports BeldeVel.Core
Imports BeldeVel.Core.Logging
Imports BeldeVel.Core.WinForms.General
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.WinFormsControls.ProjectTree
Imports BrivoVik.WinFormsControls.Session
Imports BrivoVik.WinFormsControls.WindowsLoading
Imports BrivoVik.WinFormsControls.WindowsManagement
Imports BrivoVik.WinFormsControls.WorkingSet
Imports BeldeVel.Core.Gaming
Imports BrivoVik.WinFormsControls
Imports System.Xml.Serialization
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETCore.Helpers

Partial Public Class Main
    Implements INotifyPropertyChanged, IUIUpdateControl

#Region "Private Member Variables"

#Region "Property Grid"

#End Region

#End Region

    Public Sub HandleContextMenuApplyFilterToAll(sender As Object, e As EventArgs)
        ' The node comes from whichever AdvTree raised the context menu, found through the menu
        ' item's owner strip and its SourceControl.
        Dim selectedNode As Node = DirectCast(CType(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode
        Dim projectObject = myProject.OpenItem(selectedNode)
        ' Nothing happens unless the opened item is a FilterObject or a subclass of it, so the
        ' menu has no effect on other item types.
        If projectObject IsNot Nothing AndAlso GetType(FilterObject).IsAssignableFrom(projectObject.GetType) Then
            Dim filterObject As FilterObject = CType(projectObject, FilterObject)
            ' Filterable controls each carry their own filter object, which takes on the project
            ' filter; controls with no filter object are skipped.
            For Each aControl As IFilterableControl In myListOfFilterableControls
                Dim controlFilterObject = aControl.FilterObject
                If controlFilterObject IsNot Nothing Then
                    controlFilterObject.ApplyFilterProjectObjectToControl(CType(projectObject, FilterObject))
                End If
            Next
            ' Filter-appliable controls are handed the project filter directly, so one menu click
            ' updates both kinds of control.
            For Each aControl As IFilterAppliableControl In myListOfFilterAppliableControls
                aControl.ApplyFilter(filterObject)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads the selected layout profile.  The selected layout profile will be the one that is currently bold in the project tree.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub HandleContextMenuLoadLayout(sender As Object, e As EventArgs)
        ' The handler needs an open project to resolve the selected node, so it logs and returns
        ' when there is none.
        If myProject Is Nothing Then
            logger.DebugExt("{E0CF5A1F-34F7-425F-98D1-79A8E351C8B1}", "Error trying to activate layout with empty project")
            Exit Sub
        End If

        Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim projectObject = myProject.OpenItem(DirectCast(CType(item.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode)
        ' Any other item type under the selected node is ignored.
        If TypeOf projectObject Is LayoutProjectObject Then
            ' The prompt only appears when a layout is already active; otherwise the new layout is
            ' applied straight away.
            If CurrentLayout IsNot Nothing Then
                Dim result As DialogResult = MessageBox.Show("Would you like to save the current layout before opening the new layout?" & Environment.NewLine & Environment.NewLine &
                                                                   "Selecting Yes will save the exact layout configuration you currently have showing on your screen(s) to the layout profile that is currently active. This will be the layout that is currently in bold text under Layouts in the Project Tree." & Environment.NewLine & Environment.NewLine &
                                                                   "Selecting No will discard any changes to the active layout you have made since last saving this layout.",
                                                                   "Save current layout", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                ' Yes saves the active layout first and then switches, No switches without saving,
                ' and Cancel leaves the current layout in place.
                Select Case result
                    Case System.Windows.Forms.DialogResult.Yes
                        SaveCurrentLayout()
                    Case System.Windows.Forms.DialogResult.No
                    Case System.Windows.Forms.DialogResult.Cancel
                        Exit Sub
                End Select
            End If
            ' Both Yes and No reach this line, so the new layout is applied whether or not the old
            ' one was saved.
            ApplyLayout(CType(projectObject, LayoutProjectObject), True)
        End If
    End Sub

    Public Sub HandleContextMenuConnectUsingChampionship(sender As Object, e As EventArgs)
        Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        ' The node's Tag must be set and be a ProjectTreeNodeItem before the node is opened as a
        ' project item.
        If DirectCast(CType(item.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode.Tag IsNot Nothing Then
            If TypeOf DirectCast(CType(item.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode.Tag Is ProjectTreeNodeItem Then
                Dim nodeItem As ProjectTreeNodeItem = CType(DirectCast(CType(item.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode.Tag, ProjectTreeNodeItem)
                Dim projectObject As Object = myProject.OpenItem(DirectCast(CType(item.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode)
                ' The championship is made active before the connection is created, so the
                ' connection starts with that championship already active.
                If TypeOf projectObject Is ChampionshipProjectItem Then
                    ActivateChampionship(DirectCast(CType(item.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode)
                    Dim championship As ChampionshipProjectItem = CType(projectObject, ChampionshipProjectItem)
                    ' Connection settings, protocol id and any extra connection details all come
                    ' from the championship item itself.
                    HandleCreateConnectionEvent(championship.ConnectionSettings, championship.ConnectionProtocolID, championship.AdditionalConnectionInformation)
                End If
            End If
        End If
    End Sub

    Public Sub HandleContextMenuLoadReplayUsingChampionship(sender As Object, e As EventArgs)
        Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        ' Uses the same checks as the connect handler; only the final step differs, loading a
        ' replay instead of opening a connection.
        If DirectCast(CType(item.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode.Tag IsNot Nothing Then
            If TypeOf DirectCast(CType(item.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode.Tag Is ProjectTreeNodeItem Then
                Dim nodeItem As ProjectTreeNodeItem = CType(DirectCast(CType(item.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode.Tag, ProjectTreeNodeItem)
                Dim projectObject As Object = myProject.OpenItem(DirectCast(CType(item.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode)
                If TypeOf projectObject Is ChampionshipProjectItem Then
                    ActivateChampionship(DirectCast(CType(item.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode)
                    LoadReplayForChampionship(CType(projectObject, ChampionshipProjectItem))
                End If
            End If
        End If
    End Sub

    Public Sub HandleContextMenuNewFolder(sender As Object, e As EventArgs)
        Dim menuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        ' Alphabetical is the fallback when nothing is selected, the selected node has no Tag, or
        ' no folder is found above it.
        Dim sortMode As ProjectFolderChildSortMode = ProjectFolderChildSortMode.Alphabetical
        Dim currentNode As Node = DirectCast(CType(menuItem.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode
        If currentNode IsNot Nothing AndAlso currentNode.Tag IsNot Nothing Then
            ' Walks up from the selected node until it reaches a folder or the root, so
            ' right-clicking an item inside a folder still finds that folder. For example, an item
            ' two levels below a folder resolves to that folder, and its ChildrenSortMode is used.
            While Not TypeOf currentNode.Tag Is ProjectTreeFolder AndAlso currentNode.Parent IsNot Nothing
                currentNode = currentNode.Parent
            End While
            ' The loop can also stop at a root node that is not a folder, so the type is checked
            ' again before reading the sort mode.
            If TypeOf currentNode.Tag Is ProjectTreeFolder Then
                sortMode = CType(currentNode.Tag, ProjectTreeFolder).ChildrenSortMode
            End If
        End If
        ' The new folder is placed by the index path of the selected node, and the parent folder's
        ' sort mode becomes its own.
        Dim newNode As Node = myProject.AddNewFolder("Tree1", "New Folder", ProjectUtilities.GenerateNodeIndexList(DirectCast(CType(menuItem.Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode), sortMode)
        ' Only the new folder's parent is re-sorted, so the new entry moves to its sorted position
        ' among its siblings.
        myProject.SortTreeNodes("Tree1", New ProjectTreeSorter(), newNode.Parent)
        ' The new node lives in the main tree, so it is mapped back to the tree the user clicked
        ' in, where label editing starts at once so the user can type a name.
        ProjectUtilities.GetMainTreeNodeFromOtherTreeNode(DirectCast(CType(menuItem.Owner, ContextMenuStrip).SourceControl, AdvTree), newNode).BeginEdit()
    End Sub

    Public Sub HandleContextMenuOpenFolderInExplorer(sender As Object, e As EventArgs)
        Dim selectedNode As Node = DirectCast(CType(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode
        ' The folder path is resolved by the project from the selected node in "Tree1", and that
        ' path is passed to the shell's explorer.exe.
        Dim folderPath As String = myProject.GetFolderPath("Tree1", selectedNode)
        ProcessHelpers.StartProcessWithShell("explorer.exe", folderPath)
    End Sub

    Public Sub HandleContextMenuDeleteFolder(sender As Object, e As EventArgs)
        ' Every answer except No counts as confirmation.
        If HandleShowMessageBoxToUser("Are you sure you want to delete the selected items?", "Are you sure you want to delete?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.No Then
            Dim selectedNodes = DirectCast(CType(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNodes
            Dim listOfNodesToDelete As List(Of Node) = New List(Of Node)()

            ' All selected nodes are first mapped to their nodes in the main tree, through the
            ' same index path, before anything is deleted, so every path is worked out against the
            ' unchanged tree. The list ends up in reverse selection order.
            For index As Integer = selectedNodes.Count - 1 To 0 Step -1
                Dim tempNode As Node = selectedNodes(index)
                Dim actualNode As Node = ProjectUtilities.GetTreeNodeFromIndexList(myProject.GetProjectTreeByName("Tree1").MainTree, ProjectUtilities.GenerateNodeIndexList(tempNode))
                ' A clicked node with no matching main-tree node is skipped.
                If actualNode IsNot Nothing Then
                    listOfNodesToDelete.Add(actualNode)
                End If
            Next

            For Each selectedNode As Node In listOfNodesToDelete
                ' Each folder is deleted in its own Try, so an error on one folder is shown to the
                ' user and the loop goes on with the rest.
                Try
                    myProject.DeleteFolder("Tree1", selectedNode)

                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Error deleting folder(s)", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Next
        End If
    End Sub

    Public Sub HandleContextMenuDeleteProjectItem(sender As Object, e As EventArgs)
        Dim selectedNodes As NodeCollection = DirectCast(CType(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNodes
        Dim listOfNodesToDelete As List(Of Node) = New List(Of Node)()

        ' The selection is copied into a plain list of nodes so it can go through the same delete
        ' routine that plugin requests use.
        For Each tempNode As Node In selectedNodes
            listOfNodesToDelete.Add(tempNode)
        Next
        DeleteProjectItemsFromNodes(listOfNodesToDelete)
    End Sub

    Private Sub DeleteProjectItemsFromNodes(ByVal selectedNodes As IEnumerable(Of Node))
        ' The confirmation lives here rather than in the callers, so both the context menu and
        ' plugin requests ask the user first.
        If MessageBox.Show("Are you sure you want to delete the selected items?", "Are you sure you want to delete?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.No Then
            Dim listOfNodesToDelete As List(Of Node) = New List(Of Node)()

            For index As Integer = selectedNodes.Count - 1 To 0 Step -1
                Dim tempNode As Node = selectedNodes(index)
                ' When the node's item has an in-memory id that is not the default value, each
                ' workbook is asked to close any worksheet for that item before the node is
                ' deleted.
                If DirectCast(tempNode.Tag, ProjectTreeNodeItem).InMemoryId <> Nothing Then
                    For Each aWorkbook In myListOfWorkbooks
                        aWorkbook.CloseWorksheetProjectObject(myProject.OpenItem(tempNode))
                    Next
                End If
                ' The clicked node is mapped to the main tree of "Tree1" by its index path; every
                ' mapping is done before the deletion loop changes the tree.
                Dim actualNode As Node = ProjectUtilities.GetTreeNodeFromIndexList(myProject.GetProjectTreeByName("Tree1").MainTree, ProjectUtilities.GenerateNodeIndexList(tempNode))
                If actualNode IsNot Nothing Then
                    listOfNodesToDelete.Add(actualNode)
                End If
            Next

            For Each selectedNode As Node In listOfNodesToDelete
                myProject.DeleteItem("Tree1", selectedNode)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Plugins ask for a deletion through an event; only a tree Node payload is acted on, and it
    ''' goes through the same confirm-and-delete path as the context menu.
    ''' </summary>
    Private Sub HandlePluginRequestDeleteProjectItem(ByVal sender As Object, e As RequestDeleteProjectItemEventArgs)
        If TypeOf e.ProjectNode Is Node Then
            Dim selectedNode As Node = CType(e.ProjectNode, Node)
            DeleteProjectItemsFromNodes(New List(Of Node) From {CType(e.ProjectNode, Node)})
        End If
    End Sub

    ''' <summary>
    ''' Deletes track items, and reactivates a track if the active one is removed. The caller must
    ''' confirm first, and each resolved node is expected to hold a track item.
    ''' </summary>
    Private Sub DeleteProjectItemsFromSelectedNodes(ByVal selectedNodes As NodeCollection)
        Dim deletedActiveTrackInd As Boolean = False
        Dim listOfNodesToDelete As List(Of Node) = New List(Of Node)()

        For index As Integer = selectedNodes.Count - 1 To 0 Step -1
            Dim tempNode As Node = selectedNodes(index)
            ' Open worksheets for the item are closed in every workbook before it is removed, in
            ' the same way as for other project items.
            If DirectCast(tempNode.Tag, ProjectTreeNodeItem).InMemoryId <> Nothing Then
                For Each aWorkbook In myListOfWorkbooks
                    aWorkbook.CloseWorksheetProjectObject(myProject.OpenItem(tempNode))
                Next
            End If
            Dim actualNode As Node = ProjectUtilities.GetTreeNodeFromIndexList(myProject.GetProjectTreeByName("Tree1").MainTree, ProjectUtilities.GenerateNodeIndexList(tempNode))
            If actualNode IsNot Nothing Then
                Dim projectObject As TrackProjectItem = CType(myProject.OpenItem(actualNode), TrackProjectItem)
                ' ReferenceEquals checks whether this is the very object currently active as the
                ' track, not merely an equal one.
                If projectObject IsNot Nothing AndAlso ReferenceEquals(GetActiveTrack(), projectObject) Then
                    ' The data layer's user-defined track information is cleared while the track
                    ' object still exists, and the flag records that a new active track will be
                    ' needed.
                    myDataDistribution.ClearUserDefinedTrackInformation()
                    deletedActiveTrackInd = True
                End If

                listOfNodesToDelete.Add(actualNode)
            End If
        Next
        ' Deletions start only after every selected node has been resolved and checked against the
        ' active track.
        For Each selectedNode As Node In listOfNodesToDelete
            myProject.DeleteItem("Tree1", selectedNode)
        Next
        ' When the active track was deleted, the first remaining child of the track folder becomes
        ' active. If the folder is empty, no track is activated.
        If deletedActiveTrackInd Then
            Dim masterTrackFolder As Node = myProject.GetFolderNodeById("Tree1", "TrackProjItems")
            If masterTrackFolder.HasChildNodes AndAlso masterTrackFolder.Nodes.Count > 0 Then
                ActivateTrack(masterTrackFolder.Nodes(0))
            End If
        End If
    End Sub

    Public Sub HandleContextMenuDeleteTrackProjectItem(sender As Object, e As EventArgs)
        ' Every answer except No proceeds to the shared track deletion routine.
        If HandleShowMessageBoxToUser("Are you sure you want to delete the selected items?", "Are you sure you want to delete?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.No Then
            Dim selectedNodes As NodeCollection = DirectCast(CType(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNodes
            DeleteProjectItemsFromSelectedNodes(selectedNodes)
        End If
    End Sub

    Public Sub HandleContextMenuDeleteCar(sender As Object, e As EventArgs)
        If MessageBox.Show("Are you sure you want to delete the selected items?", "Are you sure you want to delete?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.No Then
            Dim selectedNodes = DirectCast(CType(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNodes
            Dim listOfNodesToDelete As List(Of Node) = New List(Of Node)()

            For index As Integer = selectedNodes.Count - 1 To 0 Step -1
                Dim tempNode As Node = selectedNodes(index)
                Dim actualNode As Node = ProjectUtilities.GetTreeNodeFromIndexList(myProject.GetProjectTreeByName("Tree1").MainTree, ProjectUtilities.GenerateNodeIndexList(tempNode))
                ' The node's Tag must be a ProjectTreeNodeItem, or a subclass of it, so that its
                ' in-memory id can be used to fetch the car item.
                If actualNode IsNot Nothing AndAlso GetType(ProjectTreeNodeItem).IsAssignableFrom(actualNode.Tag.GetType) Then
                    Dim projectObject As CarProjectItem = CType(myProject.GetItem(CType(actualNode.Tag, ProjectTreeNodeItem).InMemoryId), CarProjectItem)
                    ' DeleteCar decides whether the car may be removed; only when it returns True
                    ' are worksheets closed and the node queued for deletion, so refused cars stay
                    ' in the tree.
                    If projectObject IsNot Nothing AndAlso DeleteCar(projectObject) Then
                        If CType(actualNode.Tag, ProjectTreeNodeItem).InMemoryId <> Nothing Then
                            For Each aWorkbook In myListOfWorkbooks
                                aWorkbook.CloseWorksheetProjectObject(myProject.OpenItem(actualNode))
                            Next
                        End If
                        listOfNodesToDelete.Add(actualNode)
                    End If
                End If
            Next

            ' The tree nodes are removed only after the whole selection has been handled.
            For Each selectedNode As Node In listOfNodesToDelete
                myProject.DeleteItem("Tree1", selectedNode)
            Next
        End If
    End Sub

    Public Sub HandleContextMenuDeleteCategory(sender As Object, e As EventArgs)
        If MessageBox.Show("Are you sure you want to delete the selected items?", "Are you sure you want to delete?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.No Then
            Dim selectedNodes = DirectCast(CType(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNodes
            Dim listOfNodesToDelete As List(Of Node) = New List(Of Node)()

            For index As Integer = selectedNodes.Count - 1 To 0 Step -1
                Dim tempNode As Node = selectedNodes(index)
                Dim actualNode As Node = ProjectUtilities.GetTreeNodeFromIndexList(myProject.GetProjectTreeByName("Tree1").MainTree, ProjectUtilities.GenerateNodeIndexList(tempNode))
                ' Uses the same pattern as car deletion, but TryCast yields Nothing for items that
                ' are not categories, so those nodes are skipped without an error.
                If actualNode IsNot Nothing AndAlso TypeOf actualNode.Tag Is ProjectTreeNodeItem Then
                    Dim projectObject As CategoryProjectItem = TryCast(myProject.GetItem(CType(actualNode.Tag, ProjectTreeNodeItem).InMemoryId), CategoryProjectItem)
                    ' DeleteCategory must return True for the node to be removed; the worksheets
                    ' for the category are closed first.
                    If projectObject IsNot Nothing AndAlso DeleteCategory(projectObject) Then
                        If CType(actualNode.Tag, ProjectTreeNodeItem).InMemoryId <> Nothing Then
                            For Each aWorkbook In myListOfWorkbooks
                                aWorkbook.CloseWorksheetProjectObject(myProject.OpenItem(actualNode))
                            Next
                        End If
                        listOfNodesToDelete.Add(actualNode)
                    End If
                End If
            Next

            For Each selectedNode As Node In listOfNodesToDelete
                myProject.DeleteItem("Tree1", selectedNode)
            Next
        End If
    End Sub

    Public Sub HandleContextMenuRenameFolder(sender As Object, e As EventArgs)
        Dim selectedNode As Node = DirectCast(CType(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode
        ' Starts in-place label editing; the rename itself is applied when editing ends.
        selectedNode.BeginEdit()
    End Sub

    Public Sub HandleContextMenuRenameSession(sender As Object, e As EventArgs)
        Dim selectedNode As Node = DirectCast(CType(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode
        Dim aSessionProjectItem As SessionProjectItem = CType(myProject.OpenItem(selectedNode), SessionProjectItem)
        ' The name-change listener is only set up when the node opens as a session item.
        If aSessionProjectItem IsNot Nothing Then
            ' setup listening to name changes
            RemoveHandler aSessionProjectItem.NameChanged, AddressOf HandleSessionProjectItemNameChanged
            ' Removing the handler before adding it keeps a single subscription, even if rename is
            ' chosen several times before a name change fires.
            AddHandler aSessionProjectItem.NameChanged, AddressOf HandleSessionProjectItemNameChanged
            ' Label editing starts after the listener is attached, so the name change that editing
            ' causes reaches the handler.
            selectedNode.BeginEdit()
        End If
    End Sub

    ''' <summary>
    ''' A one-shot listener: it unsubscribes itself, then writes the new user-applied session name
    ''' to the session table.
    ''' </summary>
    Private Sub HandleSessionProjectItemNameChanged(ByVal aSession As SessionProjectItem)
        ' remove listening to name changes
        RemoveHandler aSession.NameChanged, AddressOf HandleSessionProjectItemNameChanged

        ' Queues a parameterized update of SessionTable that sets UserAppliedSessionName to the
        ' session's current name on the row whose ID is the session id as a string.
        myDataDistribution.DatabaseSharedMem.AddUpdateMessageToQueue(New DB_GeneralUpdateMessage("SessionTable", "UserAppliedSessionName=@SessionName",
             "ID=@ID", {New GenericParameter("@SessionName", aSession.Name),
                        New GenericParameter("@ID", aSession.SessionID.ToString())}))
    End Sub

    Public Sub HandleContextMenuImportObject(sender As Object, e As EventArgs)
    End Sub

    Public Sub HandleContextMenuRenameProjectItem(sender As Object, e As EventArgs)
        Dim selectedNode As Node = DirectCast(CType(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode
        selectedNode.BeginEdit()
    End Sub

    Public Sub HandleContextMenuActivateSession(sender As Object, e As EventArgs)
        Dim selectedNode As Node = DirectCast(CType(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, AdvTree).SelectedNode
        ' Selecting a session activates it through the shared routine, which runs all the checks
        ' and prompts.
        ActivateSessionFromNode(selectedNode)
    End Sub

    Private Sub ActivateSessionFromNode(ByVal aNode As Node)
        If aNode IsNot Nothing Then
            Dim projectObject = myProject.OpenItem(aNode)
            If projectObject IsNot Nothing AndAlso TypeOf projectObject Is SessionProjectItem Then
                Dim aSessionProjectItem As SessionProjectItem = CType(projectObject, SessionProjectItem)

                ' Guid.Empty means the session holds no recorded id, so it is reported as empty
                ' instead of being activated.
                If aSessionProjectItem.SessionID = Guid.Empty Then
                    MessageBox.Show("This session is empty.")
                ElseIf aSessionProjectItem.SessionID() = myDataDistribution.CurrentSessionID Then
                    MessageBox.Show("This session is already active.")
                Else
                    ' A live network connection must be ended and the data layer reset before
                    ' another session can be activated. Any answer other than Yes, including No,
                    ' leaves everything as it is.
                    If myDataDistribution.IsNetworkConnected Then
                        If MessageBox.Show("You are currently connected to a network.  Would you like to disconnect and activate the selected session?", "BrivoVik", MessageBoxButtons.YesNoCancel) <> System.Windows.Forms.DialogResult.Yes Then
                            Return
                        End If
                        myDataDistribution.EndCommunication()
                        myDataDistribution.CarryOutResetPublic()
                    End If

                    ' A running replay is handled the same way: it is stopped and reset only after
                    ' the user answers Yes.
                    If myDataDistribution.IsReplayRunning Then
                        If MessageBox.Show("You are currently replaying another session.  Would you like to disconnect and activate the selected session?", "BrivoVik", MessageBoxButtons.YesNoCancel) <> System.Windows.Forms.DialogResult.Yes Then
                            Return
                        End If
                        myDataDistribution.EndCommunication()
                        myDataDistribution.CarryOutResetPublic()
                    End If

                    ' The node is marked active in the tree before the data layer starts loading
                    ' the session.
                    ActivateSessionNode(aNode)
                    ' The progress dialog is created before the activation call, so progress and
                    ' finish callbacks that arrive while the session loads find a dialog to update
                    ' and close.
                    myProgressDialog = New ProgressDialog(False, "Activating Session")
                    ' The data layer receives the session id, its network name, its display name,
                    ' a connection string for the project's database engine and the network
                    ' session id.
                    myDataDistribution.ActivateSession(aSessionProjectItem.SessionID(),
                                                       aSessionProjectItem.SessionNameFromNetwork,
                                                       aSessionProjectItem.Name,
                                                       GetDatabaseConnectionString(myProject.DatabaseEngine), aSessionProjectItem.SessionIDFromNetwork())
                    myProgressDialog.StartPosition = FormStartPosition.CenterParent
                    ' ShowDialog blocks until the finish handler closes the dialog, and Using then
                    ' disposes it.
                    Using myDialog As ProgressDialog = myProgressDialog
                        myDialog.ShowDialog()
                    End Using
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Progress updates may come from a background thread, so they are routed to the UI thread when
    ''' a sync context exists, and run directly on the calling thread when it does not.
    ''' </summary>
    Public Sub HandleUpdateProgressOfBackgroundProcess(aPercentage As Integer)
        ' to update the UI
        If UISyncContext Is Nothing Then
            HandleUpdateProgressOfBackgroundProcessOnUI(aPercentage)
        Else
            ' Post is asynchronous, so the background work does not wait for the UI to redraw the
            ' progress.
            UISyncContext.Post(Sub() HandleUpdateProgressOfBackgroundProcessOnUI(aPercentage), Nothing)
        End If
    End Sub

    Private Sub HandleUpdateProgressOfBackgroundProcessOnUI(aPercentage As Integer)
        ' Progress that arrives before the dialog exists, or after it has been closed and cleared,
        ' is dropped.
        If (myProgressDialog IsNot Nothing) Then
            myProgressDialog.Progress = aPercentage
        End If
    End Sub

    Public Sub HandleBackgroundProcessFinished(sender As Object, e As BackgroundWorkerFinishedEventArgs)
        If UISyncContext Is Nothing Then
            HandleBackgroundProcessFinishedOnUI(sender, e)
        Else
            ' Send is synchronous: the background thread waits until the UI has closed the dialog
            ' and shown any notification.
            UISyncContext.Send(Sub() HandleBackgroundProcessFinishedOnUI(sender, e), Nothing)
        End If
    End Sub

    Private Sub HandleBackgroundProcessFinishedOnUI(sender As Object, e As BackgroundWorkerFinishedEventArgs)
        If myProgressDialog IsNot Nothing Then
            ' cleanup after background process
            myProgressDialog.Close()
            ' Clearing the field stops late progress updates from reaching a closed dialog, and
            ' closing it ends the modal ShowDialog in the session activation.
            myProgressDialog = Nothing
        End If
        ' No notification is shown unless the event asks for one. Message-box style shows a modal
        ' box with an information or error icon, and the other style shows a blue or red desktop
        ' alert in the bottom-right corner, chosen by success.
        If e.ShowNotification Then
            If e.MessageStyleToShowToUser = eMessageStyleToShowToUser.ShowMessageBox Then
                If e.IsSuccessful Then
                    HandleShowMessageBoxToUser(e.MessageToShowToUser, "BrivoVik", MessageBoxIcon.Information)
                Else
                    HandleShowMessageBoxToUser(e.MessageToShowToUser, "BrivoVik", MessageBoxIcon.Error)
                End If
            Else
                If e.IsSuccessful Then
                    DesktopAlert.Show(e.MessageToShowToUser, DevComponents.DotNetBar.Controls.eDesktopAlertColor.AccentBlue, eAlertPosition.BottomRight)
                Else
                    DesktopAlert.Show(e.MessageToShowToUser, DevComponents.DotNetBar.Controls.eDesktopAlertColor.AccentRed, eAlertPosition.BottomRight)
                End If
            End If
        End If
    End Sub

End Class
