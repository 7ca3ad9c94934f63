' Sets up the main form's per-project state when a project is opened or created, and keeps the
' list of recently used projects. Opening runs HandleAuxiliaryProjectInitialisation, which records
' the project file in the recent list, detaches and empties the item lists kept for the previous
' project, resets the data distribution, reloads the items and connects to the database.
' GetDatabaseConnectionString and GetDatabasePath derive the database location from the project's
' base directory and engine. Creating a project runs HandleAuxiliaryProjectCreation, which adds a
' default category and default items and creates the database file. The recent list is held in
' myListOfMRUProjects and read from or written to a text file in the application data folder, one
' path per line.
Imports System.ComponentModel
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Extensions
Imports BrivoVik.Core.UIUpdate

Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Filtering
Imports BeldeVel.Core.NETStandard.Extensions

Partial Public Class Main
    Implements IUIUpdateControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' anIsNewProject is read only by the database connect call, so every other step runs the same
    ''' for new and existing projects. The steps run in a fixed order: lists are emptied and the
    ''' data distribution is reset before anything loads, tree nodes are refreshed after loading,
    ''' then the database is connected, and workbooks are initialised last.
    ''' </summary>
    Private Sub HandleAuxiliaryProjectInitialisation(anIsNewProject As Boolean)
        ' The opened file goes to the front of the in-memory recent list before any loading
        ' starts, so it is recorded there even if a later step throws.
        UpdateProjectMRUList(myProject.ProjectFilePath)

        myListOfTyreManufacturers.Clear()
        ' The category-change handler is detached from each old car item before the list is
        ' cleared. Once the references are dropped the handler could no longer be removed, and the
        ' old items would still call into this form whenever their category changed.
        For Each aCarProjectItem In myListOfCarProjectItems
            RemoveHandler aCarProjectItem.CurrentCategoryChanged, AddressOf HandleCarProjectItemCurrentCategoryChanged
        Next
        myListOfCarProjectItems.Clear()
        myListOfAllCarDataItems.Clear()
        myListOfCategoryProjectItems.Clear()
        myListOfGlobalFilters.Clear()
        myListOfSessionProjectItems.Clear()

        ' This runs after the lists are emptied and before any Load call, so all loading starts
        ' from a reset data distribution.
        myDataDistribution.HardReset()

        LoadAllSessionProjectItems()
        LoadAllTyreManufacturerProjectItems()
        LoadAllCategoryProjectItems()
        LoadAllCarProjectItems()
        LoadAllFilterObjects()

        ' Context menus are added only after every kind of item has loaded. The active track,
        ' championship and filter nodes are refreshed after that, so they reflect the project just
        ' opened.
        AddContextMenusToProjectRootNodes()

        UpdateActiveTrackNode()
        UpdateActiveChampionshipNode()
        UpdateActiveFilterNode()

        ' The engine string must equal "sqlite" exactly, including case. Any other value, empty
        ' included, takes the second branch, which also passes the database directory separately.
        ' Both branches use the same database name and pass anIsNewProject through.
        If myProject.DatabaseEngine = "sqlite" Then
            myDataDistribution.ConnectToExistingDatabase_SQLite("HHDatabase", GetDatabaseConnectionString(myProject.DatabaseEngine), anIsNewProject)
        Else
            myDataDistribution.ConnectToExistingDatabase("HHDatabase", GetDatabaseConnectionString(myProject.DatabaseEngine), GetDatabasePath(), anIsNewProject)
        End If

        ' These assignments write fields directly and raise no change notice themselves. The
        ' RaiseEvent lines below announce the software and race strings.
        mySoftwareStatusString = "Not connected to a network; No replay loaded; No database loaded"
        myNetowrkStatusString = ""
        myReplayStatusString = ""
        myDatabaseStatusString = ""
        myRaceStatusString = "No session running"

        ' Property names are passed as plain strings, so they must match the public property names
        ' exactly or bound controls will not refresh.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SoftwareStatusString"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RaceStatusString"))

        ' Workbooks are initialised after all item loads and after the database connect call.
        For Each aWorkbook In myListOfWorkbooks
            aWorkbook.InitializeWorkbook()
        Next
    End Sub

    ''' <summary>
    ''' The result follows myProject.DatabaseEngine; the argument is not read. With a project base
    ''' directory of D:\Race\ and engine "sqlite" this gives Data
    ''' Source='D:\Race\DatabaseData\HHDatabase.ixberen2';. Other engines get the .ixberen file, the key
    ''' spelled DataSource and a size option.
    ''' </summary>
    Private Function GetDatabaseConnectionString(DatabaseEngine As String) As String
        ' In the sqlite branch the separator is swapped first and single quotes are doubled after
        ' that, so a quote inside the path cannot end the quoted value early. For example,
        ' C:\It's\ becomes Data Source='C:\It''s\DatabaseData\HHDatabase.ixberen2'; on Windows.
        If myProject.DatabaseEngine = "sqlite" Then
            ' The path is wrapped in single quotes so that spaces in the directory stay part of
            ' one value.
            ' SQLite opens the file itself, past Mono's translation of backslashes, so the path
            ' takes the platform's separator.
            Return "Data Source='" & (GetDatabasePath() & "\HHDatabase.ixberen2").Replace("\"c, IO.Path.DirectorySeparatorChar).Replace("'", "''") & "';"
        Else
            ' This branch neither swaps separators nor doubles quotes, so the path goes in exactly
            ' as GetDatabasePath builds it, joined to the file name by a backslash.
            Return "DataSource='" & GetDatabasePath() & "\HHDatabase.ixberen';Max Database Size=4091"
        End If
    End Function

    ''' <summary>
    ''' All trailing backslashes are trimmed before the folder name is appended, so C:\Proj and
    ''' C:\Proj\ both give C:\Proj\DatabaseData with a single separator. Forward slashes are not
    ''' trimmed. Both connection strings and the non-sqlite connect call build on this path.
    ''' </summary>
    Private Function GetDatabasePath() As String
        Return myProject.ProjectBaseDirectory.TrimEnd("\"c) & "\DatabaseData"
    End Function

    ''' <summary>
    ''' Sets up a newly created project. Unlike opening, it empties only the tyre manufacturer, car,
    ''' car data and category lists, and it neither resets the data distribution nor connects to a
    ''' database. It adds the default category, the context menus and the default items, and then
    ''' creates the database file.
    ''' </summary>
    Private Sub HandleAuxiliaryProjectCreation()
        myListOfTyreManufacturers.Clear()
        For Each aCarProjectItem In myListOfCarProjectItems
            RemoveHandler aCarProjectItem.CurrentCategoryChanged, AddressOf HandleCarProjectItemCurrentCategoryChanged
        Next
        myListOfCarProjectItems.Clear()
        myListOfAllCarDataItems.Clear()
        myListOfCategoryProjectItems.Clear()

        ' The Unknown category is registered in three places that must agree: the project tree
        ' under the CategoryConfig folder, myListOfCategoryProjectItems, and the data distribution
        ' under its CategoryName.
        Dim aDefaultCategoryProjectItem = New CategoryProjectItem("Unknown", Color.Gray, myDataDistribution.UIUpdateManager)
        myProject.AddNewItem("Tree1", myProject.GetFolderNodeById("Tree1", "CategoryConfig"), "Unknown", aDefaultCategoryProjectItem)
        myListOfCategoryProjectItems.Add(aDefaultCategoryProjectItem)
        myDataDistribution.AddCategory(aDefaultCategoryProjectItem.CategoryName)

        AddContextMenusToProjectRootNodes()

        AddDefaultItems()

        ' The path is built the same way as GetDatabasePath, with the .ixberen2 name that the
        ' sqlite connection string points at. No separator swap is done here.
        CreateNewDatabase(myProject.ProjectBaseDirectory.TrimEnd("\"c) & "\DatabaseData\" & "HHDatabase.ixberen2")
    End Sub

    ''' <summary>
    ''' Keeps the newest project at index 0 and caps the list at 10 entries. For example, with 10
    ''' entries A to J, opening K inserts K at the front, making 11, and the loop drops J. Opening C
    ''' again instead removes C and reinserts it at the front, so the count stays at 10 and no trim
    ''' is needed.
    ''' </summary>
    Private Sub UpdateProjectMRUList(aProjectFilePath As String)
        Dim newMRUProject = New MRUProjectItem(aProjectFilePath)
        ' Contains matches through MRUProjectItemComparer. The removal call below compares
        ' ProjectPath with = and removes every entry that matches, not only the first.
        If myListOfMRUProjects.Contains(newMRUProject, New MRUProjectItemComparer()) Then
            RemoveMRUItemByProjectPath(aProjectFilePath)
            myListOfMRUProjects.Insert(0, newMRUProject)
        Else
            myListOfMRUProjects.Insert(0, newMRUProject)
            While myListOfMRUProjects.Count > 10
                myListOfMRUProjects.RemoveAt(myListOfMRUProjects.Count - 1)
            End While
        End If


    End Sub

    Private Sub RemoveMRUItemByProjectPath(aPath As String)
        ' The loop walks from the end so that RemoveAt shifts only entries already checked.
        ' Walking forward would skip the entry that slides into a removed slot.
        For aMRUIndex = myListOfMRUProjects.Count - 1 To 0 Step -1
            If myListOfMRUProjects(aMRUIndex).ProjectPath = aPath Then
                myListOfMRUProjects.RemoveAt(aMRUIndex)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends to whatever myListOfMRUProjects already holds, in file order, so the first line of
    ''' the file ends up nearest the front. A missing file leaves the list unchanged.
    ''' </summary>
    Private Sub InitializeMRUProjectList()
        If IO.File.Exists(APP_DATA_FOLDER & "MRU_Projects.txt") Then
            Try
                Using myReader = New IO.StreamReader(APP_DATA_FOLDER & "MRU_Projects.txt")
                    Dim aProjectFileContent = myReader.ReadToEnd()
                    ' Lines are split on Environment.NewLine, the same separator WriteLine uses in
                    ' SaveMRUProjectList. Empty and whitespace-only lines, such as the one after
                    ' the final newline, are skipped, and each path is trimmed.
                    For Each aLine In aProjectFileContent.Split(Environment.NewLine, StringSplitOptions.None)
                        If aLine.Trim().Length > 0 Then
                            myListOfMRUProjects.Add(New MRUProjectItem(aLine.Trim()))
                        End If
                    Next
                End Using
            Catch ex As Exception

            End Try

        End If
    End Sub

    ''' <summary>
    ''' False makes the writer overwrite the file. One path is written per line in list order, so
    ''' InitializeMRUProjectList reads them back newest first. Errors are discarded, leaving
    ''' whatever was written before the failure.
    ''' </summary>
    Private Sub SaveMRUProjectList()
        Try
            Using myWriter = New IO.StreamWriter(APP_DATA_FOLDER & "MRU_Projects.txt", False)
                For Each aMRUProjectItem In myListOfMRUProjects
                    myWriter.WriteLine(aMRUProjectItem.ProjectPath)
                Next
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the default championship items and adds them to the ChampConfig folder of Tree1 under
    ''' display names. Each item gets a GUID, its connection settings as key/value pairs, False and
    ''' two empty strings. Most settings lists hold Host and Port, and a few hold other keys.
    ''' Several items share a GUID while pointing at different hosts.
    ''' </summary>
    Public Sub AddDefaultChampionshipProjectItems(aProject As ProjectFramework.Project)
        Dim champ1 = New ChampionshipProjectItem(Guid.Parse("{6ADEAFEF-D2AC-4D6C-8DFC-C1B6BC5D3648}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "timing3.aks"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "11001"}}, False, "", "")
        champ1.CanChangeTyresAndRefuelInParallel = False
        ' Points table for champ1: finishing places 1 to 9 score 25, 18, 15, 12, 10, 8, 6, 4 and
        ' 2, and places from 10 on get no entry.
        champ1.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(1, 25))
        champ1.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(2, 18))
        champ1.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(3, 15))
        champ1.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(4, 12))
        champ1.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(5, 10))
        champ1.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(6, 8))
        champ1.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(7, 6))
        champ1.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(8, 4))
        champ1.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(9, 2))


        ' Same GUID, tyre/refuel setting and nine-place table as champ1; only the Host setting
        ' differs.
        Dim champ1_alkamel_cloud = New ChampionshipProjectItem(Guid.Parse("{6ADEAFEF-D2AC-4D6C-8DFC-C1B6BC5D3648}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "fiawec.datapublisher.alkamelcloud.com"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "11001"}}, False, "", "")
        champ1_alkamel_cloud.CanChangeTyresAndRefuelInParallel = False
        champ1_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(1, 25))
        champ1_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(2, 18))
        champ1_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(3, 15))
        champ1_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(4, 12))
        champ1_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(5, 10))
        champ1_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(6, 8))
        champ1_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(7, 6))
        champ1_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(8, 4))
        champ1_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(9, 2))


        Dim champ2_alkamel_cloud = New ChampionshipProjectItem(Guid.Parse("{6A6FE3D0-99D4-4D62-B15A-EB8A2FE4C614}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "imsa.datapublisher.alkamelsystems.com"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "11001"}}, False, "", "")
        ' This item and champ4 both allow tyres and refuelling in parallel and both use the
        ' thirty-place table. The nine-place items champ1 and champ1_alkamel_cloud set the flag to
        ' False.
        champ2_alkamel_cloud.CanChangeTyresAndRefuelInParallel = True

        ' Thirty-place table: 35, 32, 30, 28 and 26 for the top five, then one point less per
        ' place, from 25 at sixth down to 1 at thirtieth. For example, 12th scores 25 - (12 - 6) =
        ' 19.
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(1, 35))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(2, 32))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(3, 30))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(4, 28))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(5, 26))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(6, 25))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(7, 24))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(8, 23))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(9, 22))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(10, 21))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(11, 20))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(12, 19))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(13, 18))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(14, 17))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(15, 16))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(16, 15))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(17, 14))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(18, 13))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(19, 12))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(20, 11))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(21, 10))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(22, 9))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(23, 8))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(24, 7))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(25, 6))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(26, 5))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(27, 4))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(28, 3))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(29, 2))
        champ2_alkamel_cloud.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(30, 1))

        ' champ3 repeats champ1's GUID, settings and nine-place table, but leaves
        ' CanChangeTyresAndRefuelInParallel at whatever value the constructor sets.
        Dim champ3 = New ChampionshipProjectItem(Guid.Parse("{6ADEAFEF-D2AC-4D6C-8DFC-C1B6BC5D3648}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "timing3.aks"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "11001"}}, False, "", "")

        champ3.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(1, 25))
        champ3.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(2, 18))
        champ3.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(3, 15))
        champ3.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(4, 12))
        champ3.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(5, 10))
        champ3.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(6, 8))
        champ3.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(7, 6))
        champ3.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(8, 4))
        champ3.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(9, 2))


        ' champ4 uses the same thirty-place table as champ2_alkamel_cloud, with its own GUID, host
        ' and port.
        Dim champ4 = New ChampionshipProjectItem(Guid.Parse("{D6B3FA57-8EC8-4E80-9599-0ECB00E24CE7}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "192.168.74.12"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "10030"}}, False, "", "")
        champ4.CanChangeTyresAndRefuelInParallel = True

        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(1, 35))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(2, 32))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(3, 30))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(4, 28))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(5, 26))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(6, 25))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(7, 24))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(8, 23))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(9, 22))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(10, 21))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(11, 20))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(12, 19))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(13, 18))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(14, 17))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(15, 16))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(16, 15))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(17, 14))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(18, 13))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(19, 12))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(20, 11))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(21, 10))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(22, 9))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(23, 8))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(24, 7))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(25, 6))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(26, 5))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(27, 4))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(28, 3))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(29, 2))
        champ4.ChampionshipPointsStructure.Add(New ChampionshipPointStructureItem(30, 1))

        Dim champ4a = New ChampionshipProjectItem(Guid.Parse("{D6B3FA57-8EC8-4E80-9599-0ECB00E24CE7}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "192.168.74.12"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "10030"}}, False, "", "")
        champ4a.CanChangeTyresAndRefuelInParallel = True

        ' Items are added in the order of these calls, which differs from the order they were
        ' built in; all of them go to the same ChampConfig folder.
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "WEC Alkamel V2", champ1)
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "WEC Alkamel V2 Cloud", champ1_alkamel_cloud)
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "IMSA", champ4)
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "IWSC Alkamel V2 Cloud", champ2_alkamel_cloud)

        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "ELMS Alkamel V2", champ3)

        ' Items from here on get no points table or tyre/refuel setting in this method, so both
        ' keep whatever the constructor gives them.
        Dim champ7 = New ChampionshipProjectItem(Guid.Parse("{8FB05E94-F054-4334-B83A-B5A36FE51E8D}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "getraceresults.com"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "12922"}}, False, "", "")
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "Creventic SSL", champ7)

        Dim champ_Alms = New ChampionshipProjectItem(Guid.Parse("{6ADEAFEF-D2AC-4D6C-8DFC-C1B6BC5D3648}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "alms.datapublisher.alkamelcloud.com"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "11001"}}, False, "", "")
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "Asian Le Mans Series Cloud", champ_Alms)

        ' champTSL carries Host and Port keys whose values are empty.
        Dim champTSL = New ChampionshipProjectItem(Guid.Parse("{4E6CFD0D-3D99-42E0-BAC3-D067F5280D51}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = ""}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = ""}}, False, "", "")
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "TSL", champTSL)

        ' champRis carries only a Host key and no Port.
        Dim champRis = New ChampionshipProjectItem(Guid.Parse("{17bd7417-cb27-4b2f-be73-9adfcf6ebbfb}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "172.30.16.25"}}, False, "", "")
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "Indycar (RIS)", champRis)


        ' Besides Host and Port, this item and champGTWCEurope_cloud carry Username, Password and
        ' FTP Client keys. The two share a GUID and differ only in host and port.
        Dim champGTWCEurope = New ChampionshipProjectItem(Guid.Parse("{AEFE3427-02CB-4818-AA14-F8C801193CA9}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "xml-motorsport.sportresult.com"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "21"},
                                                                                                                   New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Username", .Value = "<ftp-username>"},
                                                                                                                   New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Password", .Value = "<ftp-password>"},
                                                                                                                   New WinFormsControls.KeyValuePair(Of String)() With {
                                                                                                                       .Key = "FTP Client",
                                                                                                                       .Value = "winscp"}}, False, "", "")
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "GTWC Europe FTP", champGTWCEurope)

        Dim champSwissTimingKafka = New ChampionshipProjectItem(Guid.Parse("{8F5A7D7C-6F8C-4B88-9C7E-7C8B16B5D0C3}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "10.2.40.3"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "9093"}}, False, "", "")
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "Swiss Timing Kafka", champSwissTimingKafka)

        Dim champGTWCEurope_cloud = New ChampionshipProjectItem(Guid.Parse("{AEFE3427-02CB-4818-AA14-F8C801193CA9}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "203.0.113.10"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "22"},
                                                                                                                   New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Username", .Value = "<ftp-username>"},
                                                                                                                   New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Password", .Value = "<ftp-password>"},
                                                                                                                   New WinFormsControls.KeyValuePair(Of String)() With {
                                                                                                                       .Key = "FTP Client",
                                                                                                                       .Value = "winscp"}}, False, "", "")
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "GTWC Europe Cloud FTP", champGTWCEurope_cloud)

        Dim champAlkamelV2NativeUS = New ChampionshipProjectItem(Guid.Parse("{6A6FE3D0-99D4-4D62-B15A-EB8A2FE4C614}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "us.datapublisher.alkamelcloud.com"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "11001"}}, False, "", "")
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "North America Alkamel V2", champAlkamelV2NativeUS)


        ' Shares champ4's GUID but uses its own host and port.
        Dim champImsa_SRO_ERMon = New ChampionshipProjectItem(Guid.Parse("{D6B3FA57-8EC8-4E80-9599-0ECB00E24CE7}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "sro.rmonitor.datapublisher.alkamelcloud.com"}, New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Port", .Value = "50001"}}, False, "", ""
                                                                             )
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "SRO America ERMon", champImsa_SRO_ERMon)


        ' The Host value here is a full request address rather than a bare host name, and no Port
        ' key is given.
        Dim champitsSinGap = New ChampionshipProjectItem(Guid.Parse("{699980F2-6C75-4120-9D18-0D183AC304FF}"), New List(Of WinFormsControls.KeyValuePair(Of String)) From {New WinFormsControls.KeyValuePair(Of String)() With {.Key = "Host", .Value = "https://api-live.its-live.net/v1/DataFeed"}}, False, "", ""
                                                                             )
        aProject.AddNewItem("Tree1", aProject.GetFolderNodeById("Tree1", "ChampConfig"), "ITS", champitsSinGap)

    End Sub

End Class
