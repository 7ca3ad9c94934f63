Imports System.IO.Compression
Imports DevComponents.AdvTree
Imports BeldeVel.ProjectFramework.Definitions
Imports Xunit

''' <summary>
''' Each test works in its own temp folder, created by the constructor and removed by Dispose;
''' projects come from TestProjectFactory with a single tree "Tree1", and most tests save, reload
''' and then check both the tree and the files on disk.
''' </summary>
Public Class ProjectTests
    Implements IDisposable

    ''' <summary>
    ''' A GUID-named folder for each instance keeps project files of different tests apart.
    ''' </summary>
    Private ReadOnly myDirectory As String = Path.Combine(Path.GetTempPath(), "BrivoVikProjectFramework.Tests", Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' One factory serves every project a test opens, including the reloads.
    ''' </summary>
    Private ReadOnly myFactory As New TestProjectFactory

    Public Sub New()
        Directory.CreateDirectory(myDirectory)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes the project files and item folders a test wrote; the Exists
        ' check avoids an exception when the folder is already gone.
        If Directory.Exists(myDirectory) Then Directory.Delete(myDirectory, True)
    End Sub

    ''' <summary>
    ''' A Project over one fresh tree "Tree1", as the main window hands its trees over.
    ''' </summary>
    Private Function OpenProject(aFilePath As String, isNewProject As Boolean, aUseArchive As Boolean) As Project
        ' The tree gets myDirectory as its last argument; the tests below find item files under
        ' this folder.
        Dim lTree As New ProjectTree(New AdvTree(), New TreeTagContainer(), New List(Of AdvTree), New List(Of TreeTagContainer), "Tree1", myFactory, myDirectory)
        ' "1.2" is the value AssertHoldsFolderAndItem later reads back as SoftwareVersion, and
        ' aUseArchive chooses between a plain project file and a zip archive.
        Return New Project(myFactory, isNewProject, aFilePath, New List(Of ProjectTree) From {lTree}, 2, aUseArchive, "1.2", "1.0", "SQLite", Nothing)
    End Function

    ''' <summary>
    ''' A new project with the folder Car Configuration\Setups (numerically sorted) holding the item
    ''' Base, whose content is changed after it was added; saved and closed.
    ''' </summary>
    Private Function CreateProjectWithFolderAndItem(aFilePath As String, aUseArchive As Boolean) As Project
        Dim lProject = OpenProject(aFilePath, True, aUseArchive)
        ' "CarConfig" is the id TestProjectFactory gives to the folder shown as "Car
        ' Configuration".
        Dim lCarConfig = lProject.GetFolderNodeById("Tree1", "CarConfig")
        ' GenerateNodeIndexList turns the parent node into the index list that AddNewFolder takes
        ' to place the new folder.
        Dim lSetups = lProject.AddNewFolder("Tree1", "Setups", ProjectUtilities.GenerateNodeIndexList(lCarConfig), ProjectFolderChildSortMode.Numerical)
        Dim lItemNode = lProject.AddNewItem("Tree1", lSetups, "Base", GetType(SetupItem), False, False)
        ' The cast holds because the factory creates the requested type, SetupItem, through its
        ' parameterless constructor.
        Dim lItem = CType(lProject.OpenItem(lItemNode), SetupItem)
        lItem.Content = "soft tyres"
        ' The flag is set by hand because Content is a plain property; SetupItem.Save writes
        ' Content and clears the flag again.
        lItem.UpdatedSinceOpen = True
        Assert.True(lProject.SaveProject())
        ' The project is closed after saving but still returned, so that callers can read its
        ' ProjectBaseDirectory.
        lProject.Destructor()
        Return lProject
    End Function

    Private Shared Sub AssertHoldsFolderAndItem(aProject As Project)
        Assert.True(aProject.LoadSuccessful)
        Assert.Equal("1.2", aProject.SoftwareVersion)
        ' Looks the item up by a backslash path of folder display names, by item name and by type.
        Dim lItemNode = aProject.GetTreeNodeUsingProjectPath("Car Configuration\Setups", "Base", GetType(SetupItem))
        Assert.NotNull(lItemNode)
        ' The parent node's tag is the ProjectTreeFolder, so this shows the Numerical sort mode
        ' survived the save.
        Assert.Equal(ProjectFolderChildSortMode.Numerical, CType(lItemNode.Parent.Tag, ProjectTreeFolder).ChildrenSortMode)
        Assert.Equal("soft tyres", CType(aProject.OpenItem(lItemNode), SetupItem).Content)
    End Sub

    <Fact>
    Public Sub ProjectWithFolderAndItem_IsSavedAndReloaded()
        Dim lPath = Path.Combine(myDirectory, "Race.tproj")
        CreateProjectWithFolderAndItem(lPath, False)

        Dim lReloaded = OpenProject(lPath, False, False)

        AssertHoldsFolderAndItem(lReloaded)
        ' The root node takes the project file name without its extension: "Race.tproj" gives
        ' "Race".
        Assert.Equal("Race", lReloaded.GetProjectTreeByName("Tree1").MainTree.Nodes(0).Text)
        ' The item file is named after the item plus the factory's ".setup", inside the folders'
        ' display names.
        Assert.True(File.Exists(Path.Combine(myDirectory, "Car Configuration", "Setups", "Base.setup")))
    End Sub

    <Fact>
    Public Sub ArchivedProject_IsOneZipThatReloadsIntoAFreshFolder()
        Dim lPath = Path.Combine(myDirectory, "Race.x")
        Dim lFirst = CreateProjectWithFolderAndItem(lPath, True)
        ' After an archived save and Destructor, the working folder is gone and only the zip
        ' remains.
        Assert.False(Directory.Exists(lFirst.ProjectBaseDirectory))
        Using lZip = ZipFile.OpenRead(lPath)
            ' The zip must hold the project file "BrivoVik.proj" at its root and the item file at
            ' any depth, which is why EndsWith is used.
            Assert.Contains(lZip.Entries, Function(e) e.FullName = "BrivoVik.proj")
            Assert.Contains(lZip.Entries, Function(e) e.FullName.EndsWith("Base.setup"))
        End Using

        Dim lReloaded = OpenProject(lPath, False, True)

        AssertHoldsFolderAndItem(lReloaded)
        ' The reload works in a different folder from the first project's.
        Assert.NotEqual(lFirst.ProjectBaseDirectory, lReloaded.ProjectBaseDirectory)
        lReloaded.Destructor()
    End Sub

    <Fact>
    Public Sub FileThatIsNoProject_DoesNotLoad()
        ' Plain XML without the ProjectFrameworkProject root.
        Dim lPlain = Path.Combine(myDirectory, "Other.tproj")
        File.WriteAllText(lPlain, "<Settings><Version>2</Version></Settings>")
        ' A file that is no project gives LoadSuccessful False rather than an exception.
        Assert.False(OpenProject(lPlain, False, False).LoadSuccessful)

        ' An archive that holds no project file.
        Dim lContent = Path.Combine(myDirectory, "content")
        Directory.CreateDirectory(lContent)
        File.WriteAllText(Path.Combine(lContent, "notes.txt"), "x")
        Dim lArchive = Path.Combine(myDirectory, "Other.x")
        ' CreateFromDirectory zips only the folder's contents, so the archive holds just notes.txt
        ' at its root.
        ZipFile.CreateFromDirectory(lContent, lArchive)
        Dim lProject = OpenProject(lArchive, False, True)
        Assert.False(lProject.LoadSuccessful)
        ' Destructor is called on the failed project too.
        lProject.Destructor()
    End Sub

    <Fact>
    Public Sub ItemOpenWhenSaved_IsDeletedAfterReload()
        ' The item was open at the save, so its stored tag carries an id no loaded object has.
        Dim lPath = Path.Combine(myDirectory, "Race.tproj")
        CreateProjectWithFolderAndItem(lPath, False)
        Dim lReloaded = OpenProject(lPath, False, False)
        Dim lItemNode = lReloaded.GetTreeNodeUsingProjectPath("Car Configuration\Setups", "Base", GetType(SetupItem))

        ' DeleteItem must remove both the node and the file even though the stored id matches no
        ' loaded object.
        lReloaded.DeleteItem("Tree1", lItemNode)

        Assert.Null(lReloaded.GetTreeNodeUsingProjectPath("Car Configuration\Setups", "Base", GetType(SetupItem)))
        Assert.False(File.Exists(Path.Combine(myDirectory, "Car Configuration", "Setups", "Base.setup")))
    End Sub

    <Fact>
    Public Sub RenamedFolder_GivesItemsInItsSubfoldersTheirPath()
        Dim lProject = OpenProject(Path.Combine(myDirectory, "Race.tproj"), True, False)
        Dim lSetups = lProject.AddNewFolder("Tree1", "Setups", ProjectUtilities.GenerateNodeIndexList(lProject.GetFolderNodeById("Tree1", "CarConfig")), ProjectFolderChildSortMode.Alphabetical)
        Dim lWet = lProject.AddNewFolder("Tree1", "Wet", ProjectUtilities.GenerateNodeIndexList(lSetups), ProjectFolderChildSortMode.Alphabetical)

        ' RenameFolder returns an empty string on success; the lSetups node stays valid and now
        ' shows "Tyres".
        Assert.Equal("", lProject.RenameFolder("Tree1", lSetups, New CellEditEventArgs(Nothing, eTreeAction.Code, "Tyres")))
        ' The item is added after the rename, so its path must already use the new folder name.
        Dim lItemNode = lProject.AddNewItem("Tree1", lWet, "Base", GetType(SetupItem), False, False)

        Dim lItemPath = lProject.Path(CType(lItemNode.Tag, ProjectTreeNodeItem).InMemoryId, "Tree1")
        ' Path returns a backslash-separated path without the file extension; the backslashes are
        ' turned into the platform separator before comparing with Path.Combine.
        Assert.Equal(Path.Combine(myDirectory, "Car Configuration", "Tyres", "Wet", "Base"), lItemPath.Replace("\"c, Path.DirectorySeparatorChar))
    End Sub

    <Fact>
    Public Sub TakenNames_GetACounter()
        Dim lProject = OpenProject(Path.Combine(myDirectory, "Race.tproj"), True, False)
        Dim lCarConfig = lProject.GetFolderNodeById("Tree1", "CarConfig")
        Dim lIndexList = ProjectUtilities.GenerateNodeIndexList(lCarConfig)

        Assert.Equal("Base", lProject.AddNewItem("Tree1", lCarConfig, "Base", GetType(SetupItem), False, False).Text)
        ' A taken item name gets the counter right after it, "Base(1)", while a taken folder name
        ' gets it after a space, "Setups (1)".
        Assert.Equal("Base(1)", lProject.AddNewItem("Tree1", lCarConfig, "Base", GetType(SetupItem), False, False).Text)
        Assert.Equal("Setups", lProject.AddNewFolder("Tree1", "Setups", lIndexList, ProjectFolderChildSortMode.Alphabetical).Text)
        Assert.Equal("Setups (1)", lProject.AddNewFolder("Tree1", "Setups", lIndexList, ProjectFolderChildSortMode.Alphabetical).Text)
    End Sub

    <Fact>
    Public Sub Sorter_PutsFoldersFirstAndOrdersItemsByTheFolderSortMode()
        Dim lNumeric = SortedChildTexts(ProjectFolderChildSortMode.Numerical)
        Dim lAlphabetical = SortedChildTexts(ProjectFolderChildSortMode.Alphabetical)

        ' The folder "Sub" sorts first. Numerical mode puts 2 before 10, with the non-numeric
        ' "Wet" after them; Alphabetical compares text, so "10" comes before "2" because '1' <
        ' '2'.
        Assert.Equal({"Sub", "2", "10", "Wet"}, lNumeric)
        Assert.Equal({"Sub", "10", "2", "Wet"}, lAlphabetical)
    End Sub

    Private Shared Function SortedChildTexts(aSortMode As ProjectFolderChildSortMode) As String()
        ' The nodes are built directly without a Project, so only ProjectTreeSorter is tested; the
        ' children are added as Wet, 10, 2 and then Sub, so every mode has to reorder them.
        Dim lFolder As New Node("Setups") With {.Tag = New ProjectTreeFolder("Setups", aSortMode, "")}
        For Each lText In {"Wet", "10", "2"}
            lFolder.Nodes.Add(New Node(lText) With {.Tag = New ProjectTreeNodeItem(GetType(SetupItem), Guid.NewGuid(), lText, ".setup")})
        Next
        lFolder.Nodes.Add(New Node("Sub") With {.Tag = New ProjectTreeFolder("Sub", aSortMode, "")})
        lFolder.Nodes.Sort(New ProjectTreeSorter)
        Return lFolder.Nodes.Cast(Of Node).Select(Function(n) n.Text).ToArray()
    End Function

End Class
