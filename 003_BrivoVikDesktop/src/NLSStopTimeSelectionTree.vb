' Shows the .json stop-time files found under two base folders as a folder tree with check boxes,
' and keeps at most one file checked through the check handler. The constructor builds a
' FileSystemWatcher for each folder, fills the tree through GetFileList and adds the instance to a
' shared list that the Disposed handler removes it from. A watcher event rebuilds the whole tree
' and then checks again the file whose path was last stored. Checking a file unchecks the other
' nodes, stores its path and raises SelectedNSLStopTimeChanged. While check states are changed in
' bulk, the AfterCheck handler is detached so that it does not run again.
Imports System.ComponentModel
Imports System.IO
Imports DevComponents.AdvTree
Imports BeldeVel.Core.NETStandard.Logging

Public Class NLSStopTimeSelectionTree

    Private Delegate Sub GetFileListDelegate(sender As Object, e As FileSystemEventArgs)

    Public Event SelectedNSLStopTimeChanged(sender As NLSStopTimeSelectionTree, aNLSStopTimeFilePath As String)

    Private myDisposed As Boolean = False

    Private myListOfWatchers As New List(Of FileSystemWatcher)
    ''' <summary>
    ''' Gets every base folder passed to AddWatcher, including one whose watcher could not be
    ''' created. This lets GetFileList still scan it, while myListOfWatchers holds only the watchers
    ''' that were created.
    ''' </summary>
    Private myListOfFilePaths As New List(Of String)

    ''' <summary>
    ''' Outlives each tree rebuild, so GetFileList can check the matching file node again after
    ''' Nodes.Clear.
    ''' </summary>
    Private mySelectedNLSStopTimeFilePath As String = ""

    ''' <summary>
    ''' Each tree adds itself when it is constructed and removes itself only in the Disposed
    ''' handler.
    ''' </summary>
    Public Shared Property SharedListOfAllNLSStopTimeSelectionTrees As New List(Of NLSStopTimeSelectionTree)
    Private logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    Public Sub New()

        ' This call is required by the designer. 
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call. 
        InitializeTree()

        Nodes.Clear()

        AddWatcher(Globals.PROGRAM_DATA_FOLDER + "Default NLS Stop Times")
        AddWatcher(Core.Globals.MY_DOCUMENTS_FOLDER + "NLS Stop Times")

        ' Attached here so that GetFileList's RemoveHandler/AddHandler pair leaves exactly one
        ' subscription.
        AddHandler Me.AfterCheck, AddressOf HandleNLSStopTimeTreeCheckChanged

        Me.GetFileList()

        SharedListOfAllNLSStopTimeSelectionTrees.Add(Me)
    End Sub

    Private Sub AddWatcher(aFilePath As String)
        ' Recorded before the Try, so a folder whose watcher fails (for example, one that does not
        ' exist yet) is still scanned. PopulateTree then logs it and skips it.
        myListOfFilePaths.Add(aFilePath)

        Try
            Dim myWatcher As New FileSystemWatcher()
            myWatcher.Path = aFilePath
            myWatcher.IncludeSubdirectories = True
            ' Reports renames, creations, deletions and size changes of files and folders, but not
            ' changes to timestamps or attributes alone.
            myWatcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.Size

            ' Add event handlers.
            AddHandler myWatcher.Changed, AddressOf HandleFileWatcherEvent
            AddHandler myWatcher.Created, AddressOf HandleFileWatcherEvent
            AddHandler myWatcher.Deleted, AddressOf HandleFileWatcherEvent
            AddHandler myWatcher.Renamed, AddressOf HandleFileWatcherEvent
            ' Turned on only after all four handlers are attached, so no event arrives before a
            ' handler is there.
            myWatcher.EnableRaisingEvents = True

            myListOfWatchers.Add(myWatcher)
        Catch ex As Exception
            logger.Error(ex, "{E02B4F35-1430-43B7-8D10-E421ABB7B575}", "Error creating the FileSystemWatcher: " & aFilePath)
        End Try
    End Sub

    Private Sub InitializeTree()
        Dim elementStyle1 As New DevComponents.DotNetBar.ElementStyle()
        elementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square
        elementStyle1.Name = "ElementStyle1"
        elementStyle1.TextColor = System.Drawing.SystemColors.ControlText
        AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.BackColor = System.Drawing.SystemColors.Window
        BackgroundStyle.Class = "TreeBorderKey"
        BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ExpandButtonType = DevComponents.AdvTree.eExpandButtonType.Triangle
        LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        NodeStyle = elementStyle1
        PathSeparator = ";"
        Styles.Add(elementStyle1)
        TabIndex = 0
        Text = "AdvTree1"
    End Sub

    Private Sub NLSStopTimeSelectionTree_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        ' The flag keeps a repeated Disposed notification from disposing the watchers twice.
        If myDisposed = False Then
            myDisposed = True

            For Each myWatcher In myListOfWatchers
                RemoveHandler myWatcher.Changed, AddressOf HandleFileWatcherEvent
                RemoveHandler myWatcher.Created, AddressOf HandleFileWatcherEvent
                RemoveHandler myWatcher.Deleted, AddressOf HandleFileWatcherEvent
                RemoveHandler myWatcher.Renamed, AddressOf HandleFileWatcherEvent
                myWatcher.Dispose()
            Next

            SharedListOfAllNLSStopTimeSelectionTrees.Remove(Me)
        End If
    End Sub

    ''' <summary>
    ''' The watchers keep running, but their events are dropped until ReenableFileWatchers attaches
    ''' the handlers again.
    ''' </summary>
    Public Sub DisableFileWatchers()
        For Each myWatcher In myListOfWatchers
            RemoveHandler myWatcher.Changed, AddressOf HandleFileWatcherEvent
            RemoveHandler myWatcher.Created, AddressOf HandleFileWatcherEvent
            RemoveHandler myWatcher.Deleted, AddressOf HandleFileWatcherEvent
            RemoveHandler myWatcher.Renamed, AddressOf HandleFileWatcherEvent
        Next
    End Sub

    ''' <summary>
    ''' Each call adds one subscription per event, so it pairs with a DisableFileWatchers call made
    ''' before it.
    ''' </summary>
    Public Sub ReenableFileWatchers()
        For Each myWatcher In myListOfWatchers
            AddHandler myWatcher.Changed, AddressOf HandleFileWatcherEvent
            AddHandler myWatcher.Created, AddressOf HandleFileWatcherEvent
            AddHandler myWatcher.Deleted, AddressOf HandleFileWatcherEvent
            AddHandler myWatcher.Renamed, AddressOf HandleFileWatcherEvent
        Next
    End Sub

    ''' <summary>
    ''' Watcher events arrive on a worker thread. When a UI context exists, Post queues the rebuild
    ''' onto it without waiting. Otherwise the tree is rebuilt on the calling thread.
    ''' </summary>
    Private Sub HandleFileWatcherEvent(sender As Object, e As FileSystemEventArgs)
        If MainModule.UISyncContext Is Nothing Then
            GetFileList()
        Else
            MainModule.UISyncContext.Post(
                Sub()
                    GetFileList()
                End Sub, Nothing)
        End If
    End Sub

    Public Sub GetFileList()
        ' Detached during the rebuild so that adding nodes cannot reach the selection handler.
        RemoveHandler Me.AfterCheck, AddressOf HandleNLSStopTimeTreeCheckChanged

        Me.Nodes.Clear()

        For Each myString In myListOfFilePaths
            Me.PopulateTree(myString, Nothing)
        Next

        AddHandler Me.AfterCheck, AddressOf HandleNLSStopTimeTreeCheckChanged

        ' Checks the stored file again. If that file has vanished, no node matches and nothing is
        ' checked, but the stored path is kept.
        For Each mySubNode As Node In Me.Nodes
            SetCheckboxBasedOnFilePath(mySubNode, mySelectedNLSStopTimeFilePath)
        Next
    End Sub

    ''' <summary>
    ''' Matches only folder nodes (Tag is Nothing) by their display text. Same-named folders under
    ''' the two base folders therefore merge: an "A" in each root gives one "A" node that holds the
    ''' files from both.
    ''' </summary>
    Private Function GetNodeByName(aName As String, aParentNode As Node) As Node
        Dim myListOfNodes As NodeCollection

        If aParentNode Is Nothing Then
            myListOfNodes = Me.Nodes
        Else
            myListOfNodes = aParentNode.Nodes
        End If

        For Each mySubNode As Node In myListOfNodes
            If mySubNode.Tag Is Nothing Then
                If mySubNode.Text = aName Then
                    Return mySubNode
                End If
            End If
        Next

        Return Nothing
    End Function

    Private Sub PopulateTree(aBaseDirectory As String, aParentNode As Node)
        If Directory.Exists(aBaseDirectory) = False Then
            logger.InfoExt("{921613B9-BAC8-49BB-B616-4A0081F7E684}",
                           "NLS Stop Times base directory does not exist: " & aBaseDirectory)
            Exit Sub
        End If

        ' Folders are added before files, so at each level the folder nodes come first.
        Dim myFolders() As String = Directory.GetDirectories(aBaseDirectory)

        For Each mySubFolder As String In myFolders
            Dim myNode As Node = GetNodeByName(Path.GetFileName(mySubFolder), aParentNode)

            ' A matching folder node is reused and only its contents are added. Its Name keeps the
            ' path where it was first found.
            If myNode Is Nothing Then
                myNode = New Node(Path.GetFileName(mySubFolder))

                myNode.Name = mySubFolder
                myNode.Expand()
                myNode.Tag = Nothing
                myNode.Image = My.Resources.Folder_Close_16
                myNode.ImageExpanded = My.Resources.Folder_Open_16

                If aParentNode Is Nothing Then
                    Me.Nodes.Add(myNode)
                Else
                    aParentNode.Nodes.Add(myNode)
                End If
            End If

            ' Builds the child path as base plus folder name with one backslash between them, so
            ' "C:\Data\" and "Sub" become "C:\Data\Sub".
            PopulateTree(aBaseDirectory.TrimEnd("\"c) & "\" & Path.GetFileName(mySubFolder), myNode)
        Next

        Dim myFiles() As String = Directory.GetFiles(aBaseDirectory)

        For Each myFileP As String In myFiles
            If Path.GetExtension(myFileP) = ".json" Then
                Dim myNode As Node = New Node(Path.GetFileNameWithoutExtension(myFileP))

                myNode.CheckBoxVisible = True
                ' A Tag holding the full path marks the node as a file. It is the value stored and
                ' raised when the node is checked.
                myNode.Tag = myFileP
                myNode.Name = myFileP

                If aParentNode Is Nothing Then
                    Me.Nodes.Add(myNode)
                Else
                    aParentNode.Nodes.Add(myNode)
                End If
            End If
        Next
    End Sub

    Private Sub HandleNLSStopTimeTreeCheckChanged(sender As Object, e As AdvTreeCellEventArgs)
        ' Only checking reacts. Unchecking a file leaves the stored path and raises no event.
        If e.Cell.Parent.Checked = True Then
            ' Detached so that UncheckAllNodes setting Checked = False does not call this handler
            ' again.
            RemoveHandler Me.AfterCheck, AddressOf HandleNLSStopTimeTreeCheckChanged

            Dim myNode As Node = e.Cell.Parent
            For Each mySubNode As Node In Me.Nodes
                UncheckAllNodes(mySubNode, myNode)
            Next

            AddHandler Me.AfterCheck, AddressOf HandleNLSStopTimeTreeCheckChanged

            mySelectedNLSStopTimeFilePath = CStr(myNode.Tag)

            RaiseEvent SelectedNSLStopTimeChanged(Me, CStr(myNode.Tag))
        End If
    End Sub

    Private Sub UncheckAllNodes(aNode As Node, aRefNode As Node)
        ' Skips the reference node together with its subtree. Passing Nothing as aRefNode unchecks
        ' every node in the branch.
        If Object.Equals(aNode, aRefNode) = False Then
            aNode.Checked = False

            For Each mySubNode As Node In aNode.Nodes
                UncheckAllNodes(mySubNode, aRefNode)
            Next
        End If
    End Sub

    Private Sub SetCheckboxBasedOnFilePath(aNode As Node, aFilePath As String)
        ' A folder node has no Tag, so the search always continues into it. A file node that
        ' matches ends the search on that branch.
        If aNode.Tag IsNot Nothing Then
            If aNode.Tag = aFilePath Then
                aNode.Checked = True

                Exit Sub
            End If
        End If

        For Each mySubNode As Node In aNode.Nodes
            SetCheckboxBasedOnFilePath(mySubNode, aFilePath)
        Next
    End Sub

    ''' <summary>
    ''' Stores the path first, so later rebuilds keep it. It then clears every check and checks only
    ''' the nodes that hold this path.
    ''' </summary>
    Public Sub SetSelectedTimes(aFilePath As String)
        mySelectedNLSStopTimeFilePath = aFilePath

        For Each myNode As Node In Me.Nodes
            UncheckAllNodes(myNode, Nothing)
        Next

        For Each mySubNode As Node In Me.Nodes
            SetCheckboxBasedOnFilePath(mySubNode, mySelectedNLSStopTimeFilePath)
        Next
    End Sub

End Class
