' Holds one open project: a list of ProjectTree objects whose contents are written to and read
' back from one XML project file, optionally packed into a zip archive. With archiving, the
' constructor works in a hidden temporary directory that every tree uses as its base path. Saving
' writes the XML there, copies the directory aside, zips the copy and copies the zip over the
' project file. Without archiving, the XML sits in the project file's own folder. Most public
' methods pass the call to the ProjectTree whose TreeName matches, and adds, deletes and renames
' save the project afterwards; a lock and a running save counter keep an older background save
' from overwriting a newer one.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports DevComponents.AdvTree
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETFramework.Helpers
Imports BeldeVel.ProjectFramework.Definitions

Public Class Project
    Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
    ''' <summary>
    ''' Guards mySaveOrder, myNextSaveOrder and myLastCopiedSaveOrder, which are read and changed
    ''' both by SaveProject on the calling thread and by SaveProjectFileAsync on pool threads.
    ''' </summary>
    Dim myLockObject As New Object()
    ''' <summary>
    ''' Maps each archived save's random suffix to the sequence number it was given. The entry is
    ''' added in SaveProject and removed in CopyIfNewestSave, whether that save's zip is copied or
    ''' dropped.
    ''' </summary>
    Private mySaveOrder As New Dictionary(Of String, Long)
    ''' <summary>
    ''' Last sequence number handed out. It goes up by one per archived save, so a save started
    ''' later always holds a larger number than one started earlier.
    ''' </summary>
    Private myNextSaveOrder As Long
    ''' <summary>
    ''' Sequence number of the save whose zip last reached the project file. A zip whose number is
    ''' not above this is dropped, so the file only ever moves forward.
    ''' </summary>
    Private myLastCopiedSaveOrder As Long
    Dim myProjectFilePath As String
    ''' <summary>
    ''' Always ends in exactly one backslash, so file names are appended to it directly, as in the
    ''' fixed XML name used by SaveProject and LoadProject.
    ''' </summary>
    Dim myProjectContentsDirectory As String
    Private myUseArchive As Boolean
    Private myProjectTreeCollection As List(Of ProjectTree)
    Private myProjectFactory As IProjectFactory

    ''' <summary>
    ''' Shared across instances, not per project: each constructor call replaces it, so the most
    ''' recently built project decides how integer object IDs map to types for all of them.
    ''' </summary>
    Friend Shared ObjectIDUpgrader As Func(Of Integer, Type)

    ''' <summary>
    ''' Set by Copy to the node being copied.
    ''' </summary>
    Public Property Clipboard As Object

    ' -------------------- Project Properties -------------------
    Public ReadOnly Property ProjectName As String
        Get
            ' File name of the project without folder or extension, for example a project file
            ' C:\Work\Demo.abc gives Demo. It is used as the text of every root node and, without
            ' archiving, as the XML file name.
            Return System.IO.Path.GetFileNameWithoutExtension(myProjectFilePath)
        End Get
    End Property

    Public Property LoadErrorMessage As String = Nothing
    Public Property Version As Integer
    Public Property SoftwareVersion As String
    Public Property MinimumSoftwareVersion As String
    Public Property DatabaseEngine As String
    Public Property NLSStopTimesFilePath As String
    Public ReadOnly Property ProjectFilePath As String
        Get
            Return myProjectFilePath
        End Get
    End Property

    Public ReadOnly Property ProjectBaseDirectory As String
        Get
            Return myProjectContentsDirectory
        End Get
    End Property

    ''' <summary>
    ''' Starts True, so a newly created project counts as loaded; only the load branch of the
    ''' constructor changes it.
    ''' </summary>
    Public Property LoadSuccessful As Boolean = True

    ''' <summary>
    ''' Wires every tree to this project, chooses the contents directory, then either builds empty
    ''' trees and a folder layout for a new project or reads the existing file. The ID upgrader is
    ''' stored in the shared field first, and the version, engine and software version values passed
    ''' in can be replaced by values read from the file.
    ''' </summary>
    Public Sub New(ByVal projectFactory As IProjectFactory, isNewProject As Boolean, ByVal aProjectFilePath As String, aProjectTreeCollection As List(Of ProjectTree), aProjectVersion As Integer, aUseArchive As Boolean, aSoftwareVersion As String, aMinimumSoftwareVersion As String, aDatabaseEngine As String, anObjectIDUpgrader As Func(Of Integer, Type))
        ObjectIDUpgrader = anObjectIDUpgrader
        LoadErrorMessage = Nothing
        Version = aProjectVersion
        SoftwareVersion = aSoftwareVersion
        MinimumSoftwareVersion = aMinimumSoftwareVersion
        DatabaseEngine = aDatabaseEngine
        myProjectFactory = projectFactory
        myProjectFilePath = aProjectFilePath
        myUseArchive = aUseArchive 'Flag to indicate if we should bother making a temporary project directory or not.
        myProjectTreeCollection = aProjectTreeCollection
        If myUseArchive Then
            ' A fresh temporary directory per instance. Trimming and re-adding the backslash makes
            ' it end in exactly one, however the helper returns it.
            myProjectContentsDirectory = WindowsFileHelpers.GetTemporaryDirectory("BrivoVik").TrimEnd("\"c) & "\"
        Else
            ' Without archiving the trees work directly in the folder that holds the project file.
            myProjectContentsDirectory = System.IO.Path.GetDirectoryName(myProjectFilePath).TrimEnd("\"c) & "\"
        End If
        For Each tree As ProjectTree In myProjectTreeCollection
            ' Any tree can ask for a save through this event; the handler is the parameterless
            ' SaveProject, which runs a full save that waits for the archive copy.
            AddHandler tree.ProjectSaveRequired, AddressOf SaveProject
            tree.BaseFilePath = myProjectContentsDirectory
        Next

        If isNewProject Then
            'new project
            Dim st As New DevComponents.DotNetBar.ElementStyle
            st.Font = New Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
            For Each x As ProjectTree In myProjectTreeCollection
                x.MainTree.Nodes.Clear()
                x.MainTree.Nodes.Add(New Node(Me.ProjectName))
                ' The root carries a marker string as its tag rather than a folder object, and
                ' dragging it is switched off.
                x.MainTree.Nodes(0).Tag = "NO_FOLDER"
                x.MainTree.Nodes(0).Style = st
                x.MainTree.Nodes(0).Image = myProjectFactory.GetProjectIcon()
                x.MainTree.Nodes(0).DragDropEnabled = False
                ' Each view tree of a ProjectTree gets its own root with the same text, tag, style
                ' and icon as the main tree's root.
                For Each y As AdvTree In x.Trees
                    y.Nodes.Clear()
                    y.Nodes.Add(New Node(Me.ProjectName))
                    y.Nodes(0).Style = st
                    y.Nodes(0).Tag = "NO_FOLDER"
                    y.Nodes(0).Image = myProjectFactory.GetProjectIcon()
                    y.Nodes(0).DragDropEnabled = False
                Next
            Next
            ' The directory must exist before the factory lays out folders in it. In archive mode
            ' it is also hidden.
            Dim directoryInfo As DirectoryInfo = Directory.CreateDirectory(myProjectContentsDirectory)
            If (myUseArchive) Then
                directoryInfo.Attributes = FileAttributes.Directory Or FileAttributes.Hidden
            End If
            myProjectFactory.CreateFolderStructure(myProjectContentsDirectory)
            myProjectFactory.CreateBaseTreeStructure(myProjectTreeCollection)

        Else
            ' When the load fails, FinishProjectLoad, the root renaming and the structure rebuild
            ' are all skipped and the trees keep whatever LoadProject left in them.
            LoadSuccessful = LoadProject()
            If LoadSuccessful Then
                myProjectFactory.FinishProjectLoad(myProjectTreeCollection)
                'Could be better handled by something other than hard-coding the "ProjectTree", but this will work for now.
                For Each x As ProjectTree In myProjectTreeCollection
                    ' Root text follows the current file name, so a project file renamed on disk
                    ' shows its new name; trees with no nodes are skipped.
                    If x.MainTree.Nodes.Count > 0 Then x.MainTree.Nodes(0).Text = Me.ProjectName
                    For Each y As AdvTree In x.Trees
                        If y.Nodes.Count > 0 Then y.Nodes(0).Text = Me.ProjectName
                    Next
                Next
                ' Version here is the value read from the file when it had a Version element,
                ' otherwise the value passed to the constructor. Only 2 or more gets the base
                ' structure applied again after loading.
                If Version >= 2 Then 'Total Hack to Sort the tree structure nicely - change if statement to allow some rearrangement.
                    myProjectFactory.CreateBaseTreeStructure(myProjectTreeCollection)
                End If
            End If
        End If

        DisableDragDrop()
    End Sub

    ''' <summary>
    ''' Lets each tree release its own state, then in archive mode removes the whole temporary
    ''' contents directory. Errors while deleting it are swallowed. No save runs here, so the
    ''' project file on disk keeps whatever the last save wrote.
    ''' </summary>
    Public Sub Destructor()
        For Each y As ProjectTree In Me.myProjectTreeCollection
            y.Destructor()
        Next
        If myUseArchive Then
            Try
                If Directory.Exists(myProjectContentsDirectory) Then Directory.Delete(myProjectContentsDirectory, True)
            Catch ex As Exception
                'not much we can do with this error
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Full save: with archiving it waits until the zip has been copied over the project file
    ''' before returning.
    ''' </summary>
    Public Function SaveProject() As Boolean
        Return SaveProject(False)
    End Function

    ''' <summary>
    ''' Save the project based on the current project contents directory whether we are packing the 
    ''' file or not
    ''' </summary>
    Public Function SaveProject(aUseFastSave As Boolean) As Boolean
        ' Each tree writes its objects first, so the files in the contents directory match the XML
        ' written next and the copy made afterwards.
        SaveAll()
        Dim saveFilePath As String = ""
        If Me.myUseArchive Then
            ' Inside an archive the XML always has this fixed name, which LoadProject looks for
            ' first.
            saveFilePath = myProjectContentsDirectory & "BrivoVik.proj"
        Else
            ' Without archiving the XML is written as ProjectName plus the factory's extension in
            ' the project's folder.
            saveFilePath = myProjectContentsDirectory & Me.ProjectName & myProjectFactory.GetProjectFileExtension()
        End If

        Try
            ' Collapses these two folders of the tree named Tree1 before the trees write
            ' themselves. Any exception here, such as when either folder is not found, goes to the
            ' catch below and the save returns False without writing.
            GetFolderNodeById("Tree1", "CarConfig").Collapse()
            GetFolderNodeById("Tree1", "TrackProjItems").Collapse()
            ' A Nothing encoding makes XmlTextWriter write UTF-8. The Using block disposes the
            ' writer even if a tree's Save throws.
            Using xtw As New XmlTextWriter(saveFilePath, Nothing)
                xtw.WriteStartDocument()
                xtw.Formatting = Formatting.Indented
                xtw.Indentation = 3
                ' The DOCTYPE name and the root element name are the same; LoadProject only
                ' accepts a file once it meets an element with this name.
                xtw.WriteDocType("ProjectFrameworkProject", "", "", "")

                xtw.WriteStartElement("ProjectFrameworkProject")
                ' Trees write in collection order, and LoadProject hands ProjectTree elements back
                ' by position. The collection must therefore hold the same trees in the same order
                ' when saving and when loading.
                For Each y As ProjectTree In Me.myProjectTreeCollection
                    y.Save(xtw)
                Next

                'This is for backwards compatibility
                xtw.WriteStartElement("Version")
                ' These settings follow the trees inside the root. LoadProject matches them by
                ' element name, so their order among themselves does not matter.
                xtw.WriteString(CStr(Me.Version))
                xtw.WriteEndElement()

                xtw.WriteStartElement("SoftwareVersion")
                xtw.WriteString(Me.SoftwareVersion)
                xtw.WriteEndElement()

                xtw.WriteStartElement("MinimumSoftwareVersion")
                xtw.WriteString(Me.MinimumSoftwareVersion)
                xtw.WriteEndElement()

                xtw.WriteStartElement("DatabaseEngine")
                xtw.WriteString(Me.DatabaseEngine)
                xtw.WriteEndElement()

                xtw.WriteStartElement("NLSStopTimesFilePath")
                xtw.WriteString(Me.NLSStopTimesFilePath)
                xtw.WriteEndElement()

                xtw.WriteEndElement()
                xtw.WriteEndDocument()
                xtw.Close()
            End Using
        Catch ex As Exception
            ' Any failure writing the XML reaches the user and the log, and the archive step below
            ' is not reached.
            MessageBox.Show(ex.Message, "Error saving project file. Please check you have enough space on your disk.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            logger.Error(ex, "{F3D4D3CE-9AB3-45DD-94BE-AEEB16D3CC81}", "Error saving project file")
            Return False
        End Try

        If myUseArchive Then
            'Save the archive to the main project file and delete the main project files
            Try
                ' One random number names both the copy of the contents directory and the side
                ' zip. For example, suffix 12345 gives a copy ...\Tmp12345 next to the contents
                ' directory and Demo.abc12345 next to the project file, so overlapping saves work
                ' on different paths.
                Dim randString As String = CStr(RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next())
                SyncLock myLockObject
                    ' The number is taken under the lock, so two saves started one after the other
                    ' get 1 and 2 even if their zips finish in the other order.
                    myNextSaveOrder += 1
                    mySaveOrder(randString) = myNextSaveOrder
                End SyncLock
                ' Trimming the trailing backslash before appending puts the copy beside the
                ' contents directory, not inside it, so the copy is not copied into itself.
                Dim tempDirectoryPath As String = myProjectContentsDirectory.TrimEnd("\"c) & randString

                ' The copy freezes the contents as of this save, so edits made while the zip is
                ' built cannot change the files being packed.
                FileHelperFunctions.CopyDirectory(myProjectContentsDirectory, tempDirectoryPath, True)
                If aUseFastSave Then
                    ' Fast save: zipping, copying and clean-up run on a pool thread and the call
                    ' reports True before the archive exists. Errors there are only logged.
                    Task.Run(Sub() SaveProjectFileAsync(tempDirectoryPath, randString))
                    Return True
                Else
                    ' No compression, so this step only packs files. False for
                    ' includeBaseDirectory puts the directory's contents at the zip root, where
                    ' LoadProject expects the XML after extracting.
                    ZipFile.CreateFromDirectory(tempDirectoryPath, myProjectFilePath & randString, CompressionLevel.NoCompression, False)
                    ' Remembers a failed copy so the side zip and copied directory are still
                    ' removed before False is reported.
                    Dim copyFailed As Boolean = False
                    SyncLock myLockObject
                        Try
                            ' A failed overwrite is logged and makes SaveProject report
                            ' False.
                            CopyIfNewestSave(randString)
                        Catch ex As Exception 'There was a problem saving the archived project file
                            logger.Error(ex, "{974BBA1C-9932-4122-A00A-658D31D44E43}", "Error saving archived project file")
                            copyFailed = True
                        End Try
                    End SyncLock
                    ' Clean-up of this save's own side zip and copied directory. An error deleting
                    ' either one falls to the outer catch and the save reports False.
                    If File.Exists(myProjectFilePath & randString) Then File.Delete(myProjectFilePath & randString)
                    Directory.Delete(tempDirectoryPath, True)
                    If copyFailed Then Return False
                End If
            Catch ex As Exception 'There was a problem saving the archived project file
                ' Covers the directory copy, the zip and the clean-up; the copy step has its own
                ' catch inside the lock.
                logger.Error(ex, "{B8907F3D-5B00-4C13-8A9E-3A0968CE5B8C}", "Error saving archived project file")
                Return False
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Copies the zipped side file over the project file unless a later save was copied already,
    ''' so an older background save cannot overwrite a newer one. Called under myLockObject.
    ''' </summary>
    Private Sub CopyIfNewestSave(aRandString As String)
        ' The entry always exists here, because SaveProject adds it before the zip is made. It is
        ' removed before the copy, so the map does not grow when the copy is skipped or throws.
        Dim saveOrder As Long = mySaveOrder(aRandString)
        mySaveOrder.Remove(aRandString)
        ' Example: background saves 1 and 2 overlap and 2 finishes first. Save 2 is copied and the
        ' mark becomes 2; when save 1 arrives, 1 > 2 is false and its older zip is dropped.
        If saveOrder > myLastCopiedSaveOrder Then
            File.Copy(myProjectFilePath & aRandString, myProjectFilePath, True)
            ' The mark rises only after File.Copy succeeds. A failed copy leaves it unchanged, so
            ' a save started earlier can still be copied afterwards.
            myLastCopiedSaveOrder = saveOrder
        End If
    End Sub

    ''' <summary>
    ''' Background half of a fast save, run by Task.Run. Each step has its own Try, so a failure
    ''' zipping or copying still lets the side zip and the copied directory be removed; nothing
    ''' reaches the caller except the log.
    ''' </summary>
    Private Sub SaveProjectFileAsync(aTempDirectoryPath As String, aRandString As String)
        Try
            ZipFile.CreateFromDirectory(aTempDirectoryPath, myProjectFilePath & aRandString, CompressionLevel.NoCompression, False)
            ' The lock is needed because SaveProject may be handing out a new number on the
            ' calling thread at the same moment.
            SyncLock myLockObject
                Try
                    CopyIfNewestSave(aRandString)
                Catch ex As Exception 'There was a problem saving the archived project file
                    logger.Error(ex, "{A6DB895D-FBA1-48F1-8DB7-1C348FDEF5C7}", "Error saving archived project file")
                End Try
            End SyncLock
        Catch ex As Exception 'There was a problem saving the archived project file
            logger.Error(ex, "{6324D11D-462E-4E1B-B75F-3D9358657E0A}", "Error saving archived project file")
        End Try
        Try
            If File.Exists(myProjectFilePath & aRandString) Then File.Delete(myProjectFilePath & aRandString)
        Catch ex As Exception
            logger.Error(ex, "{CCC9716D-E8D8-4361-B37B-F0E9C73189E3}", "Error saving file")
        End Try
        Try
            Directory.Delete(aTempDirectoryPath, True)
        Catch ex As Exception
            logger.Error(ex, "{D401A8D2-0F29-4CFB-921F-9D3C11565EA8}", "Error saving file")
        End Try
    End Sub

    ''' <summary>
    ''' Unpacks the archive when one is used, then walks the XML with a forward-only reader. Each
    ''' ProjectTree element goes to the tree at the same position, and the version and settings
    ''' elements go into properties. Returns False when the XML file is missing, when no root
    ''' element is found, or when any read throws; errors extracting the archive are not caught here
    ''' and reach the caller.
    ''' </summary>
    Public Function LoadProject() As Boolean
        'Read the XML into object data
        Dim aFilePathToLoadFrom As String
        If myUseArchive Then
            ' ExtractToDirectory throws on files that already exist, so any directory left at this
            ' path is removed first.
            If Directory.Exists(myProjectContentsDirectory) Then Directory.Delete(myProjectContentsDirectory, True)
            ZipFile.ExtractToDirectory(myProjectFilePath, myProjectContentsDirectory)
            Dim directoryInfo As DirectoryInfo = New DirectoryInfo(myProjectContentsDirectory)
            directoryInfo.Attributes = FileAttributes.Directory Or FileAttributes.Hidden
            ' The fixed name is tried first, then ProjectName.proj; if neither is in the archive
            ' the load fails.
            aFilePathToLoadFrom = myProjectContentsDirectory & "BrivoVik.proj"
            If Not File.Exists(aFilePathToLoadFrom) Then
                aFilePathToLoadFrom = myProjectContentsDirectory & Me.ProjectName & ".proj"
                If Not File.Exists(aFilePathToLoadFrom) Then
                    Return False 'File doesn't exist in the project location
                End If
            End If
        Else
            ' Without archiving the project file itself is the XML.
            aFilePathToLoadFrom = myProjectFilePath
        End If

        ' These two are cleared, so a file without them leaves them empty rather than keeping the
        ' constructor's values. Version, DatabaseEngine and NLSStopTimesFilePath keep their
        ' previous values when absent.
        Me.MinimumSoftwareVersion = ""
        Me.SoftwareVersion = ""

        Dim xmlReader As XmlTextReader = New XmlTextReader(aFilePathToLoadFrom)
        ' No resolver, so the DOCTYPE and any external reference are not fetched.
        xmlReader.XmlResolver = Nothing
        Try
            Dim projectTreeIndex As Integer = 0
            Dim rootElementFound As Boolean = False
            ' Every branch moves the reader on, by Read, ReadString or a tree's Load. Load has to
            ' leave the reader past the tree's content, otherwise this loop keeps handing it the
            ' same element.
            While Not xmlReader.EOF
                ' Dispatch is by node name only, so end tags carry the same names and reach the
                ' same cases; the branches step over them with Read.
                Select Case xmlReader.Name
                    Case "ProjectFrameworkProject"
                        rootElementFound = True
                        xmlReader.Read()
                    Case "ProjectTree"
                        ' ProjectTree elements met before the root, end tags, and elements beyond
                        ' the number of trees in the collection are all stepped over without
                        ' loading.
                        If rootElementFound Then
                            If xmlReader.IsStartElement Then
                                If projectTreeIndex < myProjectTreeCollection.Count Then
                                    ' Example: with three trees and a file holding two ProjectTree
                                    ' elements, trees 0 and 1 are loaded and tree 2 keeps what it
                                    ' had.
                                    myProjectTreeCollection(projectTreeIndex).Load(xmlReader)
                                    projectTreeIndex += 1
                                Else
                                    xmlReader.Read()
                                End If
                            Else
                                xmlReader.Read()
                            End If
                        Else
                            xmlReader.Read()
                        End If
                    Case "Version"
                        ' ReadString leaves the reader on the end tag and the Read steps off it. A
                        ' non-numeric value makes CInt throw, and the load returns False.
                        Me.Version = CInt(xmlReader.ReadString())
                        xmlReader.Read()
                    Case "SoftwareVersion"
                        Me.SoftwareVersion = xmlReader.ReadString()
                        xmlReader.Read()
                    Case "MinimumSoftwareVersion"
                        Me.MinimumSoftwareVersion = xmlReader.ReadString()
                        xmlReader.Read()
                    Case "DatabaseEngine"
                        Me.DatabaseEngine = xmlReader.ReadString()
                        xmlReader.Read()
                    Case "NLSStopTimesFilePath"
                        Me.NLSStopTimesFilePath = xmlReader.ReadString()
                        xmlReader.Read()
                    Case Else
                        xmlReader.Read()
                End Select
            End While
            ' The reader is still closed by the Finally block on this early return.
            If Not rootElementFound Then Return False
            xmlReader.Close()
            ' Each view tree is rebuilt as a deep copy of the loaded main tree's root, so every
            ' view starts the same as the main tree. A main tree with no nodes would throw here
            ' and fail the load.
            For Each ProjectTree As ProjectTree In Me.myProjectTreeCollection
                For Each Tree As AdvTree In ProjectTree.Trees
                    Tree.Nodes.Clear()
                    Tree.Nodes.Add(ProjectTree.MainTree.Nodes(0).DeepCopy())
                Next
            Next

            Return True
        Catch ex As Exception
            ' Load failures are logged at Debug level only; the caller sees just False.
            logger.Debug(ex, "{96858A29-1422-4090-8B0A-4033EA2F528D}", "Error loading project")
            Return False
        Finally
            xmlReader.Close()
        End Try

    End Function

#Region "Add/Remove"
    ''' <summary>
    ''' Adds a new object of the given type to the named tree. When aNode is an item its parent
    ''' folder is the target, and when it is a folder it is the target itself. Optionally runs a
    ''' fast save and tells the user if it fails. Returns the tree's new node, or Nothing when no
    ''' tree has that name.
    ''' </summary>
    Public Function AddNewItem(aTreeName As String, aNode As DevComponents.AdvTree.Node, fileName As String, objectType As Type, aSaveProjectAfterAdd As Boolean, forceOverwrite As Boolean) As Node
        'aTree is your 'main' tree.  THis needs to ALWAYS be passed in.
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = aTreeName Then
                If Not TypeOf aNode.Tag Is ProjectTreeFolder Then
                    ' GenerateNodeIndexList turns the target folder node into the index list the
                    ' tree uses to place the new object.
                    Dim indexList As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(aNode.Parent)
                    Dim aNewNode = y.AddNewObject(fileName, indexList, objectType, forceOverwrite)
                    ' A fast save, so True only means the XML was written; in archive mode the zip
                    ' is still being built in the background.
                    If aSaveProjectAfterAdd AndAlso Not SaveProject(True) Then MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.",
                                                                                                "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return aNewNode
                Else
                    Dim indexList As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(aNode)
                    'Save the Project
                    Dim aNewNode = y.AddNewObject(fileName, indexList, objectType, forceOverwrite)
                    If aSaveProjectAfterAdd AndAlso Not SaveProject(True) Then MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.",
                                                                                                "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return aNewNode
                End If

            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Shortcut that always saves afterwards and never forces an overwrite.
    ''' </summary>
    Public Function AddNewItem(aTreeName As String, aNode As DevComponents.AdvTree.Node, fileName As String, projectObject As IProjectObject) As Node
        Return AddNewItem(aTreeName, aNode, fileName, projectObject, True, False)
    End Function

    ''' <summary>
    ''' Finds the folder by its id in the named tree and delegates. GetFolderNodeById throws when
    ''' the id is an empty string.
    ''' </summary>
    Public Function AddNewItem(aTreeName As String, aNodeId As String, fileName As String, projectObject As IProjectObject) As Node
        For Each y As ProjectTree In myProjectTreeCollection
            If y.TreeName = aTreeName Then
                Return AddNewItem(aTreeName, GetFolderNodeById(y.TreeName, aNodeId), fileName, projectObject, True, False)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same placement and save rules as the type-based overload, but adds an object instance the
    ''' caller already built.
    ''' </summary>
    Public Function AddNewItem(aTreeName As String, aNode As DevComponents.AdvTree.Node, fileName As String, projectObject As IProjectObject, aSaveProjectAfterAdd As Boolean, forceOverwrite As Boolean) As Node
        'aTree is your 'main' tree.  THis needs to ALWAYS be passed in.
        For Each y As ProjectTree In myProjectTreeCollection
            If y.TreeName = aTreeName Then
                If Not TypeOf aNode.Tag Is ProjectTreeFolder Then
                    Dim indexList As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(aNode.Parent)
                    Dim aNewNode = y.AddNewObject(fileName, indexList, projectObject, forceOverwrite)
                    If aSaveProjectAfterAdd AndAlso Not SaveProject(True) Then MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.",
                                                                                                "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return aNewNode
                Else
                    Dim indexList As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(aNode)
                    'Save the Project
                    Dim aNewNode = y.AddNewObject(fileName, indexList, projectObject, forceOverwrite)
                    If aSaveProjectAfterAdd AndAlso Not SaveProject(True) Then MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.",
                                                                                                "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return aNewNode
                End If

            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Shortcut that always saves afterwards and never forces an overwrite.
    ''' </summary>
    Public Function AddNewItem(aTreeName As String, aNode As DevComponents.AdvTree.Node, fileName As String, objectType As Type) As Node
        Return AddNewItem(aTreeName, aNode, fileName, objectType, True, False)
    End Function

    ''' <summary>
    ''' Looks up the target folder by id in the named tree, then adds with a save and no forced
    ''' overwrite.
    ''' </summary>
    Public Function AddNewItem(aTreeName As String, aNodeId As String, fileName As String, objectType As Type) As Node
        For Each y As ProjectTree In myProjectTreeCollection
            If y.TreeName = aTreeName Then
                Return AddNewItem(aTreeName, GetFolderNodeById(y.TreeName, aNodeId), fileName, objectType, True, False)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Imports a file into the named tree under the folder chosen the same way as in AddNewItem.
    ''' Unlike adding, no save follows.
    ''' </summary>
    Public Function ImportItem(aTreeName As String, aNode As DevComponents.AdvTree.Node, aFilePath As String, anObjectType As Type) As IProjectObject
        For Each y As ProjectTree In myProjectTreeCollection
            If y.TreeName = aTreeName Then
                If Not TypeOf aNode.Tag Is ProjectTreeFolder Then
                    Dim indexList As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(aNode.Parent)
                    Return y.ImportObjectFromFile(aFilePath, anObjectType, indexList)
                Else
                    Dim indexList As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(aNode)
                    Return y.ImportObjectFromFile(aFilePath, anObjectType, indexList)
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the factory's folder context menu for an empty name, and passes an empty string and
    ''' True on to the tree unchanged.
    ''' </summary>
    Public Function AddNewFolder(aTreeName As String, objectFileName As String, anIndexList As List(Of Integer), aChildSortMode As ProjectFolderChildSortMode) As Node
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = aTreeName Then
                Return y.AddNewFolder(objectFileName, anIndexList, aChildSortMode, myProjectFactory.GetFolderContextMenu(""), "", True)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same as the overload above, but with a context menu supplied by the caller.
    ''' </summary>
    Public Function AddNewFolder(aTreeName As String, objectFileName As String, anIndexList As List(Of Integer), aChildSortMode As ProjectFolderChildSortMode, aContextMenu As ContextMenuStrip) As Node
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = aTreeName Then
                Return y.AddNewFolder(objectFileName, anIndexList, aChildSortMode, aContextMenu, "", True)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Goes depth-first through nested folders and opens every item node found; the children of
    ''' item nodes are not visited.
    ''' </summary>
    Public Sub OpenAllChildrenOfNode(selectedNode As Node)
        For Each aNode As Node In selectedNode.Nodes
            If TypeOf aNode.Tag Is ProjectTreeNodeItem Then
                OpenItem(aNode)
            Else
                OpenAllChildrenOfNode(aNode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps the selected node, which may belong to a view tree, to its node in a main tree and asks
    ''' the owning ProjectTree to open it. The loop stops with Nothing at the first tree where no
    ''' main node is found, and otherwise the first tree whose main tree holds the match opens it.
    ''' </summary>
    Public Function OpenItem(selectedNode As Node) As IProjectObject
        Dim selectedMainNode As Node

        For Each y As ProjectTree In Me.myProjectTreeCollection
            selectedMainNode = ProjectUtilities.GetMainTreeNodeFromOtherTreeNode(y.MainTree, selectedNode)
            If selectedMainNode Is Nothing Then
                Return Nothing
            End If
            If (y.MainTree Is selectedMainNode.TreeControl) Then
                Return y.OpenExistingObject(selectedNode)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Every tree with this name is asked to close the object, optionally saving it first.
    ''' </summary>
    Public Sub CloseItem(aTreeName As String, objectId As Guid, saveBeforeClosing As Boolean)
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = aTreeName Then
                y.CloseObject(objectId, saveBeforeClosing)
            End If
        Next
    End Sub

    Public Sub CloseItem(selectedTree As AdvTree, selectedNode As Node, saveBeforeClosing As Boolean)
        If TypeOf selectedNode.Tag Is ProjectTreeNodeItem Then
            If CType(selectedNode.Tag, ProjectTreeNodeItem).FileLoaded Then
                Dim objectId As Guid = CType(selectedNode.Tag, ProjectTreeNodeItem).InMemoryId
                For Each y As ProjectTree In Me.myProjectTreeCollection
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only item nodes are deleted. For a folder node nothing happens and no save runs; after an
    ''' item is deleted a fast save runs.
    ''' </summary>
    Public Sub DeleteItem(aTreeName As String, selectedNode As Node)
        If TypeOf selectedNode.Tag Is ProjectTreeNodeItem Then
            For Each y As ProjectTree In Me.myProjectTreeCollection
                If y.TreeName = aTreeName Then
                    y.DeleteObject(selectedNode)
                End If
            Next
            If Not SaveProject(True) Then MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.",
                                                          "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' A fast save runs afterwards even when no tree has the name.
    ''' </summary>
    Public Sub DeleteAllChildItems(aTreeName As String, selectedNode As Node)
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = aTreeName Then
                y.DeleteAllChildItems(selectedNode)
            End If
        Next
        If Not SaveProject(True) Then MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.",
                                                      "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' The index path is taken before the folder is deleted from the main tree, then used to find
    ''' the matching node in each view tree and remove it there. Returns the tree's error text, or
    ''' Nothing when no tree has the name.
    ''' </summary>
    Public Function DeleteFolder(aTreeName As String, folder As Node) As String
        Dim aDeleteError As String = Nothing
        For Each y As ProjectTree In myProjectTreeCollection
            If y.TreeName = aTreeName Then
                Dim indexList As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(folder)
                aDeleteError = y.DeleteFolder(folder, True)
                For Each x As AdvTree In y.Trees
                    y.DeleteFolderNode(ProjectUtilities.GetTreeNodeFromIndexList(x, indexList))
                Next
            End If
        Next
        ' Saves even when the delete returned an error text; the save result is not checked.
        SaveProject(True)
        Return aDeleteError
    End Function
#End Region

#Region "Edit"
    ''' <summary>
    ''' Renames from an in-place cell edit, runs a fast save and returns the tree's error text.
    ''' Returns Nothing and saves nothing when no tree has the name.
    ''' </summary>
    Public Function RenameItem(aTreeName As String, objectId As Guid, newName As CellEditEventArgs) As String
        Dim aRenameError As String
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = aTreeName Then
                aRenameError = y.RenameObject(objectId, newName)
                If Not SaveProject(True) Then MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.",
                                                              "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return aRenameError
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same as the overload above, with the new name given as plain text.
    ''' </summary>
    Public Function RenameItem(aTreeName As String, objectId As Guid, newName As String) As String
        Dim aRenameError As String
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = aTreeName Then
                aRenameError = y.RenameObject(objectId, newName)
                If Not SaveProject(True) Then MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.",
                                                              "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return aRenameError
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Saves once before the rename and once after it, then sets the new text on the node at the
    ''' same index path in each view tree, skipping views where that path finds nothing. The final
    ''' save and its message run only when no tree has the name.
    ''' </summary>
    Public Function RenameFolder(aTreeName As String, aNode As DevComponents.AdvTree.Node, newName As CellEditEventArgs) As String
        Dim aRenameError As String = Nothing
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = aTreeName Then
                Dim indexList As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(aNode)
                SaveProject(True)
                aRenameError = y.RenameFolder(aNode, newName)
                SaveProject(True)
                For Each x As AdvTree In y.Trees
                    Dim aTreeNode As Node = ProjectUtilities.GetTreeNodeFromIndexList(x, indexList)
                    If aTreeNode Is Nothing Then Continue For
                    aTreeNode.Text = newName.NewText
                Next
                Return aRenameError
            End If
        Next
        If Not SaveProject(True) Then MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.",
                                                      "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return Nothing
    End Function
#End Region

#Region "Save/Load/Close/Unload"
    ''' <summary>
    ''' Saves just the object with this id in every tree with the name.
    ''' </summary>
    Public Sub Save(aTreeName As String, id As Guid)
        For Each y As ProjectTree In myProjectTreeCollection
            If y.TreeName = aTreeName Then
                y.SaveId(id)
            End If
        Next

    End Sub

    Public Sub Save(selectedTree As AdvTree, selectedNode As Node)
        For Each y As ProjectTree In Me.myProjectTreeCollection
        Next
    End Sub

    ''' <summary>
    ''' Each tree writes all its objects. SaveProject and CloseAll both call this before anything
    ''' else.
    ''' </summary>
    Private Sub SaveAll()
        For Each y As ProjectTree In Me.myProjectTreeCollection
            y.SaveAll()
        Next
    End Sub

    Public Sub CloseAll()
        ' Saves everything first, then each tree closes its objects without saving again.
        SaveAll()
        For Each y As ProjectTree In Me.myProjectTreeCollection
            y.CloseAll_NoSave()
        Next

    End Sub

    ''' <summary>
    ''' Each tree decides for itself which of its objects have changed and saves only those.
    ''' </summary>
    Public Sub SaveAllMofidied()
        'Cycle through all items checking which ones have been modified since we last saved it.
        For Each y As ProjectTree In Me.myProjectTreeCollection
            y.SaveAllModified()
        Next
    End Sub

    Public Sub LoadAll()
        For Each y As ProjectTree In Me.myProjectTreeCollection
            y.LoadAll()
        Next
    End Sub
#End Region

#Region "Modified"
    Public Sub ModifiedSinceOpened(selectedTree As AdvTree, selectedNode As Node)
        For Each y As ProjectTree In Me.myProjectTreeCollection
        Next
    End Sub

    Public Sub ModifiedSinceOpened(id As Guid)
        For Each y As ProjectTree In Me.myProjectTreeCollection
            ' Looks the node up across all trees and then passes it to every tree's
            ' HasBeenModified, not only to the tree that owns it.
            If Me.GetNodeItem(id) IsNot Nothing Then
                y.HasBeenModified(Me.GetNodeItem(id))
            End If
        Next
    End Sub

#End Region

#Region "Drag/Drop"

    Public Function DragCopyAndDrop(selectedTree As AdvTree, e As TreeDragDropEventArgs) As String
        Dim aMoveErrorMessage As String = Nothing

        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
        Return aMoveErrorMessage
    End Function

#End Region

#Region "Copy/Cut/Paste"
    Public Sub Cut(selectedTree As AdvTree, selectedNode As Node)
        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
    End Sub
    Public Sub Copy(selectedTree As AdvTree, selectedNode As Node)
        ' Stores the node itself in Clipboard, not a copy of it.
        Clipboard = selectedNode
    End Sub

    Public Function Paste(selectedTree As AdvTree, selectedNode As Node) As String
        Dim copyError As String = Nothing
        For Each y As ProjectTree In Me.myProjectTreeCollection


        Next
        If Not SaveProject(True) Then MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.",
                                                      "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return copyError
    End Function

#End Region

#Region "Expand/Collapse"
    Public Sub ExpandFolder(folder As Node, selectedTree As AdvTree)
        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
    End Sub

    Public Sub CollapseFolder(folder As Node, selectedTree As AdvTree)
        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
    End Sub

    Public Sub ExpandAllFolder(folder As Node, selectedTree As AdvTree)
        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
    End Sub

    Public Sub CollapseAllFolder(folder As Node, selectedTree As AdvTree)
        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
    End Sub

#End Region

#Region "GetItem"
    ''' <summary>
    ''' The first tree that returns an object for the id wins, and the result is cast to
    ''' IProjectObject.
    ''' </summary>
    Public Function GetItem(objectId As Guid) As IProjectObject
        Dim anObject As New Object
        For Each y As ProjectTree In Me.myProjectTreeCollection
            anObject = y.ReturnObject(objectId)
            If anObject IsNot Nothing Then
                Return CType(anObject, IProjectObject)
            End If
        Next
        Return Nothing
    End Function

    Public Function GetNodeItem(objectId As Guid, selectedTree As AdvTree) As ProjectTreeNodeItem
        Dim anObject As New ProjectTreeNodeItem
        For Each y As ProjectTree In Me.myProjectTreeCollection
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches trees in collection order and returns the first node found for the id.
    ''' </summary>
    Public Function GetNodeItem(objectId As Guid) As Node
        For Each ProjectTree As ProjectTree In Me.myProjectTreeCollection
            Dim aNode As Node = ProjectTree.ReturnNode(objectId)
            If aNode IsNot Nothing Then
                Return aNode
            End If
        Next

        Return Nothing

    End Function

    Public Function GetNodeItem(anObject As IProjectObject) As Node
        ' Looks the node up by the object's in-memory id.
        Return GetNodeItem(anObject.InMemoryID)
    End Function

#End Region

#Region "Path"
    ''' <summary>
    ''' The tree builds the path by searching its main tree's nodes for the id. Returns an empty
    ''' string when no tree has the name.
    ''' </summary>
    Public Function Path(id As Guid, treeName As String) As String
        'Find the node.
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = treeName Then
                Return y.MyPath(id, y.MainTree.Nodes)
            End If
        Next
        Return ""
    End Function

    Public Function Path(aProjectObject As IProjectObject, aTreeName As String) As String
        ' Path lookup by the object's in-memory id.
        Return Path(aProjectObject.InMemoryID, aTreeName)
    End Function

    Public Function GetFolderPath(treeName As String, anIndexList As List(Of Integer)) As String
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = treeName Then
            End If
        Next
        Return ""
    End Function

    Public Function GetFolderPath(treeName As String, selectedNode As Node) As String
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = treeName Then
                ' Joins the tree's folder path for the node with the node's own text using exactly
                ' one backslash; for example "A\B\" or "A\B" with node "C" both give "A\B\C".
                Return y.FolderPathBuilder(selectedNode, "").TrimEnd("\"c) & "\" & selectedNode.Text
            End If
        Next
        Return ""
    End Function

    Public Function Path(selectedNode As Node, selectedTree As AdvTree) As Object
        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
        Return Nothing
    End Function

#End Region

#Region "GetList"
    Public Function GetListOfProjectItems(selectedTree As AdvTree) As List(Of ProjectItemInfo)

        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
        Return Nothing
    End Function
    Public Function GetFolderNodeByName(folderName As String, selectedTree As AdvTree) As Node
        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
        Return Nothing

    End Function


    ''' <summary>
    ''' Returns the first node that any tree knows under this string id, or Nothing.
    ''' </summary>
    Public Function GetSpecialNode(stringId As String) As Node
        For Each ProjectTree As ProjectTree In myProjectTreeCollection
            Dim aNode As Node = CType(ProjectTree.ReturnSpecialNodeByName(stringId), Node)
            If aNode IsNot Nothing Then Return aNode
        Next

        Return Nothing
    End Function
#End Region

#Region "Other"
    Public Function GetElementType(myNode As DevComponents.AdvTree.Node, myTree As DevComponents.AdvTree.AdvTree) As Integer
        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
        Return Nothing
    End Function

    Public Function GetFolderParentId(myNode As Node, myTree As AdvTree) As String
        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
        Return Nothing
    End Function

    Public Function GetMainFolderId(myNode As Node, myTree As AdvTree) As Guid
        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
        Return Nothing
    End Function

    Public Function GetAllChildrenOfAType(id As Guid, myTree As AdvTree, myType As String) As List(Of Node)
        Dim anObject As New List(Of Node)

        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
        Return Nothing
    End Function

    Public Function GetMainNodeOfAType(id As Guid, myTree As AdvTree, myType As String) As Node
        For Each y As ProjectTree In Me.myProjectTreeCollection

        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first tree with this name, or Nothing.
    ''' </summary>
    Public Function GetProjectTreeByName(aName As String) As ProjectTree
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = aName Then
                Return y
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Maps the node to its main tree counterpart and lets the tree open everything below it,
    ''' adding each opened object to aList.
    ''' </summary>
    Public Sub OpenAllChildren(aTreeName As String, aNode As Node, aList As ICollection(Of IProjectObject))
        For Each ProjectTree As ProjectTree In Me.myProjectTreeCollection
            If (ProjectTree.TreeName = aTreeName) Then
                Dim mainNode As Node = ProjectUtilities.GetMainTreeNodeFromOtherTreeNode(ProjectTree.MainTree, aNode)
                If mainNode IsNot Nothing Then
                    ProjectTree.RecursiveOpenAll(mainNode.Nodes, aList)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds a view tree to the named ProjectTree, which is also given the tag container for it.
    ''' </summary>
    Public Sub AddNewTree(aTreeName As String, aTree As AdvTree, aTreeTagContainer As TreeTagContainer)
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = aTreeName Then
                y.AddNewTree(aTree, aTreeTagContainer)
            End If
        Next
        DisableDragDrop()
    End Sub

    ''' <summary>
    ''' Same as AddNewTree, but calls the tree's method that adds the view without copying.
    ''' </summary>
    Public Sub AddNewTreeWithoutCopy(aTreeName As String, aTree As AdvTree, aTreeTagContainer As TreeTagContainer)
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = aTreeName Then
                y.AddNewTreeWithoutCopy(aTree, aTreeTagContainer)
            End If
        Next
        DisableDragDrop()
    End Sub

    ''' <summary>
    ''' Removes the view tree from every ProjectTree with this name.
    ''' </summary>
    Public Sub RemoveTree(aTreeName As String, aTree As AdvTree)
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = aTreeName Then
                y.RemoveTree(aTree)
            End If
        Next
    End Sub

    Public Sub AddContextMenuToNode(aTreeName As String, anIndexList As List(Of Integer), aContextMenu As ContextMenuStrip)
        ' A Nothing index list is ignored rather than passed on to the tree.
        If anIndexList Is Nothing Then Exit Sub
        For Each aProjectTree As ProjectTree In Me.myProjectTreeCollection
            If aProjectTree.TreeName = aTreeName Then
                aProjectTree.AddContextMenuToItem(anIndexList, aContextMenu)
            End If
        Next

    End Sub

    ''' <summary>Returns the path of the directory of the file.</summary>
    Public Function GetItemProjectPath(aTreeName As String, aProjectObject As IProjectObject) As String
        ' Gets the object's full path through Path, then reduces it; an empty path gives an empty
        ' result.
        Dim aPath As String = Me.Path(aProjectObject, aTreeName)
        If aPath <> "" Then
            Return GetItemProjectPath(aTreeName, aPath)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reduces an item path to its folder path inside the project. For example, a tree result of
    ''' "Demo\Cars\Red\car1.x" loses the file name to become "Demo\Cars\Red", then loses the leading
    ''' segment to become "Cars\Red". A result containing five asterisks counts as not found, and
    ''' the next tree with the name is tried.
    ''' </summary>
    Public Function GetItemProjectPath(aTreeName As String, itemPath As String) As String
        If itemPath = "" Then Return ""
        Dim returnPath As String = ""
        Dim initReturnPath As String = ""
        ' Drops the contents directory from the front, so itemPath must start with it. A shorter
        ' string throws here, before the Try below.
        Dim pathToSearch As String = itemPath.Substring(myProjectContentsDirectory.Count)
        Try
            For Each y As ProjectTree In Me.myProjectTreeCollection
                If y.TreeName = aTreeName Then
                    returnPath = y.GetItemProjectPath(pathToSearch, y.MainTree.Nodes(0))
                    initReturnPath = returnPath
                    If Not returnPath.Contains("*****") Then
                        'remove file name
                        returnPath = returnPath.Substring(0, returnPath.LastIndexOf("\"))
                        'Remove project name
                        returnPath = returnPath.Substring(returnPath.IndexOf("\") + 1)
                        Return returnPath
                    End If
                End If
            Next
        Catch ex As Exception
            ' Both the tree's raw result and the partly trimmed result are logged to show which
            ' step failed.
            logger.Error(ex, "{44425F3A-3F34-4D1E-9FBB-138E4ED8A422}",
                         "Error in GetItemProjectPath: initReturnPath: " & initReturnPath & vbNewLine & "aReturnPath: " & returnPath)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Each tree searches from its main root, and the first object found wins.
    ''' </summary>
    Public Function GetObjectUsingProjectPath(aProjectPathString As String, aName As String, anObjectType As Type) As IProjectObject
        For Each y As ProjectTree In Me.myProjectTreeCollection
            Dim newObject As IProjectObject = y.OpenObjectUsingProjectPath(aProjectPathString, aName, anObjectType, y.MainTree.Nodes(0))
            If newObject IsNot Nothing Then
                Return newObject
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same search as GetObjectUsingProjectPath, but returns the tree node instead of opening the
    ''' object.
    ''' </summary>
    Public Function GetTreeNodeUsingProjectPath(aProjectPathString As String, aName As String, anObjectType As Type) As Node
        For Each y As ProjectTree In Me.myProjectTreeCollection
            Dim aNode As Node = y.GetTreeNodeUsingProjectPath(aProjectPathString, aName, anObjectType, y.MainTree.Nodes(0))
            If aNode IsNot Nothing Then
                Return aNode
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The named tree sorts the children under aBaseNode using the given comparer.
    ''' </summary>
    Public Sub SortTreeNodes(aTreeName As String, aComparer As System.Collections.IComparer, aBaseNode As DevComponents.AdvTree.Node)
        For Each y As ProjectTree In myProjectTreeCollection
            If y.TreeName = aTreeName Then
                y.SortNodes(aComparer, aBaseNode)
            End If
        Next
    End Sub

    Public Sub DisableDragDrop()
        'This is handled by ProjectTree.
    End Sub

    ''' <summary>
    ''' Adds a node with just text, image and id to the named tree at the position given by the
    ''' index list.
    ''' </summary>
    Public Sub AddEmptyNodeToTree(projectTreeName As String, text As String, anIndexList As List(Of Integer), anImage As Image, anId As String)
        For Each y As ProjectTree In Me.myProjectTreeCollection
            If y.TreeName = projectTreeName Then
                y.AddEmptyNodeToTree(text, anIndexList, anImage, anId)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Passes the node and id string to the named tree to mark the node as active.
    ''' </summary>
    Public Sub SetNodeAsActive(aTreeName As String, aNode As Node, anIDString As String)
        For Each y As ProjectTree In myProjectTreeCollection
            If y.TreeName = aTreeName Then
                y.SetNodeAsActive(aNode, anIDString)
            End If
        Next
    End Sub

    Public Sub ClearActiveNodes(aTreeName As String, aParentNode As Node, anIDString As String)
        If aParentNode Is Nothing Then Exit Sub 'This should never happen, but will crash the app if it did, so don't execute the code below.
        For Each y As ProjectTree In myProjectTreeCollection
            If y.TreeName = aTreeName Then
                y.ClearActiveNode(aParentNode, anIDString)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first matching tree's result, or Nothing when no tree has the name.
    ''' </summary>
    Public Function GetActiveNode(aTreeName As String, aParentNode As Node, anIDString As String) As Node
        For Each y As ProjectTree In myProjectTreeCollection
            If y.TreeName = aTreeName Then
                Return y.GetActiveNode(aParentNode, anIDString)
            End If
        Next
        Return Nothing
    End Function

    Public Function GetFolderNodeById(aTreeName As String, anId As String) As DevComponents.AdvTree.Node
        ' Throws for an empty id before any lookup, so callers such as SaveProject must pass real
        ' ids. Returns Nothing when no tree has the name.
        If anId = "" Then Throw New ArgumentException("The Folder ID cannot be an empty string.")
        For Each y As ProjectTree In myProjectTreeCollection
            If y.TreeName = aTreeName Then
                Return y.GetFolderNodeById(anId)
            End If
        Next
        Return Nothing
    End Function

    Public Enum ProjectItemTypes
        ManagementItem
        Folder
        File
        Unrecognised
    End Enum

#End Region

End Class
