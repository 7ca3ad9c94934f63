' Shows track map files from a program-data folder and a user documents folder as a folder tree
' with one checkable entry per map file, lets at most one map be checked at a time, and announces
' the choice through SelectedTrackChanged. FileSystemWatchers on both folders trigger GetFileList,
' which clears the tree, rebuilds it through the recursive PopulateTree, and then re-checks the
' node whose path matches the remembered selection. JSON maps are read for their version, which is
' cached by content hash across all instances, and newer or unreadable maps appear disabled. Each
' instance adds itself to a shared list when constructed and removes itself when disposed.
Imports System.IO
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.DataContainers
Imports Newtonsoft.Json

Public Class TrackContourSelectionTree
    Inherits DevComponents.AdvTree.AdvTree

    ''' <summary>
    ''' Set on the first Disposed so that watcher teardown and unregistering run once, even if
    ''' Disposed fires again.
    ''' </summary>
    Private myDisposed As Boolean = False
    ''' <summary>
    ''' Holds only the watchers whose setup succeeded; the Disposed handler disposes them.
    ''' </summary>
    Private myListOfWatchers As New List(Of System.IO.FileSystemWatcher)
    ''' <summary>
    ''' Base folders that GetFileList scans, in the order they were added. A folder is recorded even
    ''' when its watcher cannot be created, so it is still listed if it exists when a rebuild runs.
    ''' </summary>
    Private myListOfFilePaths As New List(Of String)
    ''' <summary>
    ''' Full path of the chosen map, kept across rebuilds so GetFileList can re-check it after
    ''' clearing all nodes.
    ''' </summary>
    Private mySelectedTrackContourFilePath As String = ""
    Public Event SelectedTrackChanged(sender As TrackContourSelectionTree, aTrackContourFilePath As String)

    ''' <summary>
    ''' Map versions keyed by the MD5 of the file contents and shared by all instances. An unchanged
    ''' file is parsed once, and identical copies at different paths share one entry.
    ''' </summary>
    Private Shared myTrackVersionDictionary As New Dictionary(Of String, Integer)

    Private logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Every constructed tree is added here and removed when it is disposed.
    ''' </summary>
    Public Shared Property SharedListOfAllTrackContourSelectionTrees As List(Of TrackContourSelectionTree) = New List(Of TrackContourSelectionTree)

    ''' <summary>
    ''' Highest map version that PopulateTree treats as usable; JSON maps above it are shown
    ''' disabled.
    ''' </summary>
    Const CURRENT_TRACK_MAP_VERSION As Integer = 1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        InitializeTree()

        Me.Nodes.Clear()

        ' Folders are scanned in this order, so the default maps are added before the user's. A
        ' subfolder with the same name in both ends up as one merged node (see GetNodeByName).
        AddWatcher(Globals.PROGRAM_DATA_FOLDER & "Default Track Maps")
        AddWatcher(BrivoVik.Core.Globals.MY_DOCUMENTS_FOLDER & "Track Maps")

        AddHandler Me.AfterCheck, AddressOf HandleTrackTreeCheckChanged

        GetFileList()

        SharedListOfAllTrackContourSelectionTrees.Add(Me)
    End Sub

    ''' <summary>
    ''' Records the folder for scanning and starts a recursive watcher on it. If the watcher cannot
    ''' be created, for example because the folder does not exist, the error is logged and that
    ''' folder gets no live updates.
    ''' </summary>
    Private Sub AddWatcher(ByVal aFilePath As String)
        myListOfFilePaths.Add(aFilePath)
        Try
            Dim fileWatcher As New System.IO.FileSystemWatcher
            fileWatcher.Path = aFilePath
            fileWatcher.IncludeSubdirectories = True
            ' Size catches content rewrites that keep the same name. All four events share one
            ' handler because any change leads to a full rebuild.
            fileWatcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.Size

            AddHandler fileWatcher.Changed, AddressOf HandleFileWatcherEvent
            AddHandler fileWatcher.Created, AddressOf HandleFileWatcherEvent
            AddHandler fileWatcher.Deleted, AddressOf HandleFileWatcherEvent
            AddHandler fileWatcher.Renamed, AddressOf HandleFileWatcherEvent

            fileWatcher.EnableRaisingEvents = True

            myListOfWatchers.Add(fileWatcher)
        Catch ex As Exception
            logger.Error(ex, "{E02B4F35-1430-43B7-8D10-E421ABB7B575}", "Error creating the FileSystemWatcher: " & aFilePath)
        End Try
    End Sub

    Private Sub InitializeTree()
        Dim elementStyle1 As New DevComponents.DotNetBar.ElementStyle()
        ' 
        ' elementStyle1
        ' 
        elementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square
        elementStyle1.Name = "ElementStyle1"
        elementStyle1.TextColor = System.Drawing.SystemColors.ControlText
        ' 
        ' AdvTree1
        ' 
        Me.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.BackgroundStyle.Class = "TreeBorderKey"
        Me.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ExpandButtonType = DevComponents.AdvTree.eExpandButtonType.Triangle
        Me.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.NodeStyle = elementStyle1
        Me.PathSeparator = ";"
        Me.Styles.Add(elementStyle1)
        Me.TabIndex = 0
        Me.Text = "AdvTree1"
    End Sub

    Private Sub TrackContourSelectionTree_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If Not myDisposed Then
            myDisposed = True
            For Each fileWatcher As FileSystemWatcher In myListOfWatchers
                RemoveHandler fileWatcher.Changed, AddressOf HandleFileWatcherEvent
                RemoveHandler fileWatcher.Created, AddressOf HandleFileWatcherEvent
                RemoveHandler fileWatcher.Deleted, AddressOf HandleFileWatcherEvent
                RemoveHandler fileWatcher.Renamed, AddressOf HandleFileWatcherEvent
                fileWatcher.Dispose()
            Next
            SharedListOfAllTrackContourSelectionTrees.Remove(Me)
        End If
    End Sub

    ''' <summary>
    ''' Detaches the handlers only; the watchers keep running, but their events reach nothing. Calls
    ''' must be paired with ReenableFileWatchers, because each reenable attaches another copy of
    ''' every handler and each copy triggers its own rebuild.
    ''' </summary>
    Public Sub DisableFileWatchers()
        For Each fileWatcher As FileSystemWatcher In myListOfWatchers
            RemoveHandler fileWatcher.Changed, AddressOf HandleFileWatcherEvent
            RemoveHandler fileWatcher.Created, AddressOf HandleFileWatcherEvent
            RemoveHandler fileWatcher.Deleted, AddressOf HandleFileWatcherEvent
            RemoveHandler fileWatcher.Renamed, AddressOf HandleFileWatcherEvent
        Next
    End Sub

    Public Sub ReenableFileWatchers()
        For Each fileWatcher As FileSystemWatcher In myListOfWatchers
            AddHandler fileWatcher.Changed, AddressOf HandleFileWatcherEvent
            AddHandler fileWatcher.Created, AddressOf HandleFileWatcherEvent
            AddHandler fileWatcher.Deleted, AddressOf HandleFileWatcherEvent
            AddHandler fileWatcher.Renamed, AddressOf HandleFileWatcherEvent
        Next
    End Sub

    ''' <summary>
    ''' FileSystemWatcher raises events on worker threads, so the rebuild is posted to the UI
    ''' synchronization context when one exists; otherwise GetFileList runs on the calling thread.
    ''' One file operation can raise several events, and each one queues a full rebuild.
    ''' </summary>
    Private Sub HandleFileWatcherEvent(sender As Object, e As System.IO.FileSystemEventArgs)
        If MainModule.UISyncContext Is Nothing Then
            GetFileList()
        Else
            ' if we are in a different thread, we marshal the event call to the ui thread
            MainModule.UISyncContext.Post(Sub() Me.GetFileList(), Nothing)
        End If
    End Sub

    Private Delegate Sub GetFileListDelegate(sender As Object, e As System.IO.FileSystemEventArgs)

    ''' <summary>
    ''' Rebuilds the whole tree from scratch. AfterCheck is detached while nodes are cleared and
    ''' added, so building the tree is never treated as a user pick. The stored selection is then
    ''' re-applied, because clearing discards all check states.
    ''' </summary>
    Public Sub GetFileList()
        RemoveHandler Me.AfterCheck, AddressOf HandleTrackTreeCheckChanged
        Me.Nodes.Clear()
        For Each aBaseFilePath As String In myListOfFilePaths
            PopulateTree(aBaseFilePath, Nothing)
        Next
        AddHandler Me.AfterCheck, AddressOf HandleTrackTreeCheckChanged

        For Each aNode As DevComponents.AdvTree.Node In Me.Nodes
            SetCheckboxBasedOnFilePath(aNode, mySelectedTrackContourFilePath)
        Next
    End Sub

    ''' <summary>
    ''' Finds a folder node by display text among the direct children of aParentNode, or among the
    ''' roots when it is Nothing. Only nodes with no Tag qualify, so a file node is never reused as
    ''' a folder. This lets the second base folder reuse folder nodes from the first: an "Oval"
    ''' folder under both roots gives one "Oval" node holding files from both.
    ''' </summary>
    Private Function GetNodeByName(aName As String, aParentNode As DevComponents.AdvTree.Node) As DevComponents.AdvTree.Node
        Dim nodeList As DevComponents.AdvTree.NodeCollection
        If aParentNode Is Nothing Then
            nodeList = Me.Nodes
        Else
            nodeList = aParentNode.Nodes
        End If

        For Each aNode As DevComponents.AdvTree.Node In nodeList
            If aNode.Tag Is Nothing AndAlso aNode.Text = aName Then
                Return aNode
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Walks aBaseDirectory depth first and adds folder nodes before file nodes at each level.
    ''' Folder nodes carry no Tag, while file nodes carry the full file path in both Tag and Name;
    ''' this is how the check handlers tell files from folders. Only .csv and .json files are
    ''' listed, matched by exact, case-sensitive extension.
    ''' </summary>
    Private Sub PopulateTree(ByVal aBaseDirectory As String, ByVal aParentNode As DevComponents.AdvTree.Node)
        If Not Directory.Exists(aBaseDirectory) Then
            logger.InfoExt("{B9C12624-2A26-473A-83E2-F6AF11F87ACB}", "Track map base directory does not exist: " & aBaseDirectory)
            Exit Sub
        End If

        'Fill all subdirectories first
        For Each subDirectoryFilePath In Directory.GetDirectories(aBaseDirectory)
            Dim newParentNode As DevComponents.AdvTree.Node = GetNodeByName(System.IO.Path.GetFileName(subDirectoryFilePath), aParentNode)
            If newParentNode Is Nothing Then
                newParentNode = New DevComponents.AdvTree.Node(System.IO.Path.GetFileName(subDirectoryFilePath))
                ' A merged folder keeps the path from the first base folder where it was found.
                newParentNode.Name = subDirectoryFilePath
                newParentNode.Expand()
                newParentNode.Tag = Nothing
                newParentNode.Image = My.Resources.Folder_Close_16
                newParentNode.ImageExpanded = My.Resources.Folder_Open_16
                If aParentNode Is Nothing Then
                    Me.Nodes.Add(newParentNode)
                Else
                    aParentNode.Nodes.Add(newParentNode)
                End If
            End If

            ' Trims a trailing backslash before joining, so "C:\Maps\" and "Oval" give
            ' "C:\Maps\Oval" rather than a doubled separator.
            PopulateTree(aBaseDirectory.TrimEnd("\"c) & "\" & System.IO.Path.GetFileName(subDirectoryFilePath), newParentNode)
        Next

        For Each aFilePath In Directory.GetFiles(aBaseDirectory)
            If System.IO.Path.GetExtension(aFilePath) = ".csv" Then
                ' CSV maps get no version check, stay selectable, and are marked with an (OLD)
                ' suffix.
                Dim aNode As New DevComponents.AdvTree.Node(System.IO.Path.GetFileNameWithoutExtension(aFilePath) & " (OLD)")
                aNode.CheckBoxVisible = True
                aNode.Tag = aFilePath
                aNode.Name = aFilePath
                If aParentNode Is Nothing Then
                    Me.Nodes.Add(aNode)
                Else
                    aParentNode.Nodes.Add(aNode)
                End If
            ElseIf System.IO.Path.GetExtension(aFilePath) = ".json" Then
                ' Any failure (hashing, reading, bad JSON) is logged and the file is listed as a
                ' disabled track.
                Dim version As Integer = 0
                Dim loadFailed As Boolean = False
                Try
                    Dim fileMd5 As String = BeldeVel.Core.NETFramework.Helpers.Md5FileSync.GetMd5HashOfFile(aFilePath)

                    ' A cache hit skips reading and parsing, so a rebuild re-parses only files
                    ' whose contents changed.
                    If myTrackVersionDictionary.ContainsKey(fileMd5) Then
                        version = myTrackVersionDictionary(fileMd5)
                    Else
                        Dim trackMapDef As TrackMapDefinition = JsonConvert.DeserializeObject(Of TrackMapDefinition)(File.ReadAllText(aFilePath))
                        ' A file that deserializes to Nothing, such as an empty one, keeps version
                        ' 0 and is cached as usable.
                        If trackMapDef IsNot Nothing Then
                            version = trackMapDef.Version
                        End If

                        ' Only reached after a successful parse. A failure caches nothing, so the
                        ' file is tried again on the next rebuild.
                        myTrackVersionDictionary.Add(fileMd5, version)
                    End If
                Catch ex As Exception
                    logger.Error(ex, "{6C1D2E4A-8B3F-4F7E-9A2D-5E0C7B1F3A94}", "Error reading the track map: " & aFilePath)
                    loadFailed = True
                End Try
                ' Newer and unreadable maps are blocked. For example, version 2 against
                ' CURRENT_TRACK_MAP_VERSION 1 gives a disabled node, while 0 or 1 gives a normal
                ' node.
                If version > CURRENT_TRACK_MAP_VERSION OrElse loadFailed Then
                    'Track map version not supported
                    Dim aNode As New DevComponents.AdvTree.Node(System.IO.Path.GetFileNameWithoutExtension(aFilePath) & If(loadFailed, " (This track map could not be read)", " (Please update your version of BrivoVik to use this track)"))
                    aNode.Enabled = False
                    aNode.CheckBoxVisible = True
                    aNode.Tag = aFilePath
                    aNode.Name = aFilePath
                    If aParentNode Is Nothing Then
                        Me.Nodes.Add(aNode)
                    Else
                        aParentNode.Nodes.Add(aNode)
                    End If
                Else
                    Dim aNode As New DevComponents.AdvTree.Node(System.IO.Path.GetFileNameWithoutExtension(aFilePath))
                    aNode.CheckBoxVisible = True
                    aNode.Tag = aFilePath
                    aNode.Name = aFilePath
                    If aParentNode Is Nothing Then
                        Me.Nodes.Add(aNode)
                    Else
                        aParentNode.Nodes.Add(aNode)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes the check boxes act like radio buttons, and only a node becoming checked does
    ''' anything. Unchecking the current map raises no event and leaves the stored path unchanged.
    ''' uncheckedNode holds the node just checked. Every other node is cleared with AfterCheck
    ''' detached, so those changes do not re-enter this handler, and then its Tag path is stored and
    ''' raised.
    ''' </summary>
    Private Sub HandleTrackTreeCheckChanged(ByVal sender As Object, e As DevComponents.AdvTree.AdvTreeCellEventArgs)
        If e.Cell.Parent.Checked Then
            RemoveHandler Me.AfterCheck, AddressOf HandleTrackTreeCheckChanged
            Dim uncheckedNode As DevComponents.AdvTree.Node = e.Cell.Parent

            For Each aNode As DevComponents.AdvTree.Node In Me.Nodes
                UncheckAllNodes(aNode, uncheckedNode)
            Next
            AddHandler Me.AfterCheck, AddressOf HandleTrackTreeCheckChanged

            mySelectedTrackContourFilePath = CStr(uncheckedNode.Tag)
            RaiseEvent SelectedTrackChanged(Me, CStr(uncheckedNode.Tag))
        End If
    End Sub

    ''' <summary>
    ''' Clears the check on aNode and its whole subtree, skipping aRefNode and everything beneath
    ''' it. Passing Nothing as aRefNode matches no node, so every node is cleared.
    ''' </summary>
    Private Sub UncheckAllNodes(aNode As DevComponents.AdvTree.Node, aRefNode As DevComponents.AdvTree.Node)
        If Not Object.Equals(aNode, aRefNode) Then
            aNode.Checked = False
            For Each aSubNode As DevComponents.AdvTree.Node In aNode.Nodes
                UncheckAllNodes(aSubNode, aRefNode)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Checks the first node in this branch whose Tag equals aFilePath and stops descending there.
    ''' Folder nodes, whose Tag is Nothing, are only searched through.
    ''' </summary>
    Private Sub SetCheckboxBasedOnFilePath(aNode As DevComponents.AdvTree.Node, aFilePath As String)
        If aNode.Tag IsNot Nothing AndAlso aNode.Tag = aFilePath Then
            aNode.Checked = True
        Else
            For Each aSubNode As DevComponents.AdvTree.Node In aNode.Nodes
                SetCheckboxBasedOnFilePath(aSubNode, aFilePath)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets the selection from code by clearing every check and re-checking the node for aFilePath.
    ''' The path is stored even if no node matches yet, so a later rebuild checks it once that file
    ''' appears.
    ''' </summary>
    Public Sub SetSelectedTrack(aFilePath As String)
        mySelectedTrackContourFilePath = aFilePath
        For Each aNode As DevComponents.AdvTree.Node In Me.Nodes
            UncheckAllNodes(aNode, Nothing)
        Next
        For Each aNode As DevComponents.AdvTree.Node In Me.Nodes
            SetCheckboxBasedOnFilePath(aNode, mySelectedTrackContourFilePath)
        Next
    End Sub

End Class
