' Handles the project lifecycle for the main window: creating a new project, opening an existing
' one, and copying or moving a project out of a OneDrive folder. Both create and open close any
' current project, then build an empty AdvTree for every workbook plus a main tree. They wrap
' these in a ProjectTree, construct a Project from it, raise PropertyChanged with "ProjectLoaded",
' and store the path in the most-recently-used setting. Opening stops the autosave timer first and
' restarts it on the success path and on several of the exit paths. CopyProjectToBrivoVikFolder
' relies on CopyDirectory for the file work and returns the new project file path that OpenProject
' continues with.
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.Tree
Imports BeldeVel.Core.NETCore.Helpers
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.WinForms.Helpers
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.ProjectFramework

Partial Public Class Main
    Implements IUIUpdateControl
    Implements INotifyPropertyChanged

#Region "Member Variables"

#End Region


#Region "Class Properties and Events"

#End Region

#Region "Class Functions"

    ''' <summary>
    ''' Returns True only when a project was created and saved. It returns False when the dialog is
    ''' cancelled, when the user declines the OneDrive warning, when saving fails or when any step
    ''' throws.
    ''' </summary>
    Function CreateNewProject() As Boolean
        Dim NPF As New NewProjectForm(True, "")

        Dim result As DialogResult = NPF.ShowDialog()
        If result = DialogResult.OK Then
            ' The project gets its own folder named after the project, holding a file of the same
            ' name. For example, directory "C:\Work\" and name "Alpha" give "C:\Work\Alpha\Alpha"
            ' plus the factory's extension; the trailing backslash is trimmed so it is not
            ' doubled.
            Dim newProjectFileName As String = NPF.ProjectDirectory.TrimEnd("\"c) & "\" & NPF.ProjectName & "\" & NPF.ProjectName & myProjectFactory.GetProjectFileExtension

            ' Lowercasing makes the match case-insensitive, so any path containing "OneDrive" in
            ' any casing triggers the warning.
            If newProjectFileName.ToLower().Contains("onedrive") Then
                ' Show warning message box asking user to confirm
                Dim warningDialogResult = MessageBox.Show($"Your selected directory appears to be in OneDrive. This may cause:{vbCrLf}• Sync conflicts{vbCrLf}• Performance issues{vbCrLf}• File locking problems{vbCrLf}{vbCrLf}It is recommended to select a directory outside of OneDrive.{vbCrLf}{vbCrLf}Do you want to continue anyway?", "OneDrive Location Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If warningDialogResult = DialogResult.No Then
                    Return False ' User chose to cancel
                End If
            End If

            ' The open project is saved and closed before its trees and workbook names are
            ' replaced below.
            If myProject IsNot Nothing Then
                Call SaveAndCloseProject()
            End If

            Try
                ' The two lists are built in step with the workbooks, so index i of each list
                ' refers to the same workbook; ProjectTree receives them as parallel lists.
                Dim listOfTrees As New List(Of AdvTree)
                Dim listOfTreeTags As New List(Of TreeTagContainer)
                For Each w As Workbook In myListOfWorkbooks
                    listOfTrees.Add(w.AdvTree1)
                    listOfTreeTags.Add(New TreeTagContainer)
                    w.SetWorkbookName(NPF.ProjectName, newProjectFileName)
                Next

                ' A fresh main tree replaces the previous one; the Project below is built on top
                ' of it and the workbook trees.
                myMainTree = New AdvTree
                Dim mainTree As ProjectTree = New ProjectTree(myMainTree, New TreeTagContainer, listOfTrees, listOfTreeTags, "Tree1", myProjectFactory, "")
                Dim projectTrees As New List(Of ProjectTree)
                projectTrees.Add(mainTree)
                ' True marks the project as new, and "sqlite" is the engine passed for a new
                ' project. The version string of the running assembly is stored together with the
                ' minimum software version needed to open it.
                myProject = New Project(myProjectFactory, True, newProjectFileName, projectTrees, ProjectVersion, False, Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(), MINIMUM_SOFTWARE_VERSION_OF_PROJECT, "sqlite", AddressOf ProjectFactory.GetProjectObjectTypeFromID)
                ' These expansions index Nodes(0), so they depend on the Project constructor
                ' having given every tree at least one root node.
                mainTree.MainTree.Nodes(0).Expand()
                For Each t As AdvTree In mainTree.Trees
                    t.Nodes(0).Expand()
                Next

                ' Any choice other than "Empty Project" is taken as a folder name under the user's
                ' Documents template directory and applied on top of the newly built project.
                If NPF.TemplateName <> "Empty Project" Then
                    ApplyTemplateProject(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\BrivoVik\Template Projects\" & NPF.TemplateName)
                End If

                ' Listeners are told a project is loaded before the auxiliary creation and
                ' initialisation run. True in the initialisation call marks this as a new project,
                ' while OpenProject passes False.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProjectLoaded"))

                Call HandleAuxiliaryProjectCreation()
                Call HandleAuxiliaryProjectInitialisation(True)

                ' The first save writes the project to disk. A failure here usually comes from
                ' permissions or disk space, which the message names.
                If myProject.SaveProject = False Then
                    MessageBox.Show("There was an error creating your new project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.", "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If

                My.Settings.MRU_ProjectPath = myProject.ProjectFilePath

                ' The wizard is attached to the first workbook, so this step needs at least one
                ' workbook in the list.
                If UserOptions.GetInstance().UseNewProjectWizard Then
                    myNewProjectWizard = New NewProjectWelcomeScreen
                    myListOfWorkbooks(0).AddNewProjectWizard(myNewProjectWizard)
                End If

                Return True
            Catch ex As Exception
                ' Any exception during construction, template application or initialisation lands
                ' here and is reported as a creation failure.
                logger.Error(ex, "{44A94EEF-1FCD-4142-AB75-B4641DBFF19D}", "Error creating new project")
                MessageBox.Show("There was an error creating your new project.  Please ensure you have sufficient privileges to create files in your chosen project directory.", "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End If

        Return False
    End Function


    ''' <summary>
    ''' Shows a file picker and hands the chosen file to the path-based overload. It returns False
    ''' if the user cancels or the load fails.
    ''' </summary>
    Function OpenProject() As Boolean
        ' Open the project file
        Dim myOpenFile As New OpenFileDialog()
        ' All three extensions are accepted. The overload renames ".hhlt" files and unpacks ".hht"
        ' archives before loading, so ".hhproj" is the only format opened directly.
        myOpenFile.Filter = "BrivoVik Project|*.hhlt;*.hht;*.hhproj"

        If myOpenFile.ShowDialog() = DialogResult.OK Then
            If OpenProject(myOpenFile.FileName) = True Then
                Return True
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Loads the project at the given path and returns True on success. Along the way it may copy
    ''' or move the project out of OneDrive, rename or unpack legacy files, upgrade old project
    ''' versions, and warn about database size.
    ''' </summary>
    Function OpenProject(ByVal aProjectFilePath As String) As Boolean
        ' Autosave is paused so the timer cannot save a project while it is being closed, replaced
        ' or upgraded.
        Call mySaveProjectTimer.Stop()

        If myProject IsNot Nothing Then
            ' The comparison is an exact string match, so the same file reached through a
            ' differently written path is not caught here.
            If myProject.ProjectFilePath = aProjectFilePath Then
                MessageBox.Show("This project is already open.", "Project open already", MessageBoxButtons.OK, MessageBoxIcon.Information)
                mySaveProjectTimer.Start()
                Return False
            Else
                Call SaveAndCloseProject()
            End If
        End If

        ' The free space, in MiB, is only logged; a value of -1 means no drive matched the path's
        ' root.
        Dim freeSpaceInMB As Long = GetFreeSpaceOnDrive(aProjectFilePath)
        logger.InfoExt("{761982CA-99B3-48B9-8281-B6A65A316954}", "Available free space: " & freeSpaceInMB.ToString & "MiB")

        ' Before opening the project, check if the OneDrive check is enabled
        Dim originalProjectPath As String = Nothing

        ' The check runs only when the user setting allows it. If the dialog returns a result
        ' other than Yes or No, the original OneDrive path is opened unchanged.
        If My.Settings.AllowCheckForOneDriveConflict AndAlso aProjectFilePath.ToLower().Contains("onedrive") Then
            Using oneDriveDialog As New OneDriveProjectDialog(Core.Globals.MY_HOME_FOLDER & "Projects")
                Dim oneDriveResult = oneDriveDialog.ShowDialog()

                If oneDriveResult = DialogResult.Yes Then
                    ' User wants to copy the project
                    Dim newProjectPath = CopyProjectToBrivoVikFolder(aProjectFilePath, False)
                    If newProjectPath IsNot Nothing Then
                        UpdateProjectMRUList(newProjectPath)
                        aProjectFilePath = newProjectPath
                        MessageBox.Show($"Project has been copied to {newProjectPath}", "Project Copied", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                ElseIf oneDriveResult = DialogResult.No Then
                    ' User wants to move the project
                    Dim newProjectPath = CopyProjectToBrivoVikFolder(aProjectFilePath, True)
                    If newProjectPath IsNot Nothing Then
                        UpdateProjectMRUList(newProjectPath)
                        ' The old location is dropped from the MRU list so it no longer points at
                        ' a folder that is about to be deleted.
                        RemoveMRUItemByProjectPath(aProjectFilePath)
                        originalProjectPath = aProjectFilePath
                        aProjectFilePath = newProjectPath
                        MessageBox.Show($"Project has been moved to {newProjectPath}", "Project Moved", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            End Using
        End If

        ' originalProjectPath is set only after a successful move, so the source folder is deleted
        ' only after its copy exists.
        If originalProjectPath IsNot Nothing Then
            Try
                ' Attributes are reset on the folder, its immediate files and its immediate
                ' subdirectories before the recursive delete.
                Dim dirInfo = New DirectoryInfo(Path.GetDirectoryName(originalProjectPath))

                ' Remove read-only from the directory itself
                dirInfo.Attributes = FileAttributes.Normal
                ' Remove read-only from all files in the directory
                For Each fileItem As FileInfo In dirInfo.GetFiles()
                    fileItem.Attributes = FileAttributes.Normal
                Next
                ' Remove read-only from all subdirectories as well
                For Each subDir As DirectoryInfo In dirInfo.GetDirectories()
                    subDir.Attributes = FileAttributes.Normal
                Next

                ' A failed delete only produces a warning; the project still opens from its new
                ' copy.
                Directory.Delete(Path.GetDirectoryName(originalProjectPath), True)
            Catch ex As Exception
                ' If directory deletion fails, warn but continue
                MessageBox.Show($"Unable to delete directory in OneDrive: {ex.Message}", "Partial Success", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If

        Try
            If IO.File.Exists(aProjectFilePath) Then
                ' A ".hhlt" file is renamed on disk to ".hhproj" and then loaded like any other
                ' project. For example, "C:\P\A.hhlt" becomes "C:\P\A.hhproj".
                If IO.Path.GetExtension(aProjectFilePath) = ".hhlt" Then
                    FileSystem.Rename(aProjectFilePath, aProjectFilePath.Replace(".hhlt", ".hhproj"))
                    aProjectFilePath = aProjectFilePath.Replace(".hhlt", ".hhproj")
                ElseIf IO.Path.GetExtension(aProjectFilePath) = ".hht" Then
                    ' A ".hht" file is a zip archive. The user picks where to unpack it, and
                    ' the archive must hold "BrivoVik.proj" at its root, which becomes
                    ' <ProjectName>.hhproj.
                    Dim unzippedProjectForm As New NewProjectForm(False, IO.Path.GetFileNameWithoutExtension(aProjectFilePath))
                    If unzippedProjectForm.ShowDialog() = DialogResult.OK Then
                        'Unzip the project to the desired location
                        Dim newProjectDirectory As String = unzippedProjectForm.ProjectDirectory.TrimEnd("\"c) & "\" & unzippedProjectForm.ProjectName

                        ' ExtractToDirectory throws if an entry already exists at the destination.
                        ' That exception is handled by the outer Catch and reported as a load
                        ' failure.
                        IO.Directory.CreateDirectory(newProjectDirectory)

                        ZipFile.ExtractToDirectory(aProjectFilePath, newProjectDirectory)
                        FileSystem.Rename(newProjectDirectory.TrimEnd("\"c) & "\BrivoVik.proj", newProjectDirectory.TrimEnd("\"c) & "\" & unzippedProjectForm.ProjectName & ".hhproj")
                        ' From here on, the unpacked ".hhproj" file is opened, not the archive.
                        aProjectFilePath = newProjectDirectory.TrimEnd("\"c) & "\" & unzippedProjectForm.ProjectName & ".hhproj"
                    Else
                        mySaveProjectTimer.Start()
                        Return False
                    End If
                End If

                ' The trees are rebuilt exactly as in CreateNewProject, but each workbook is named
                ' after the project file's name without its extension.
                Dim listOfTrees As New List(Of AdvTree)
                Dim listOfTreeTags As New List(Of TreeTagContainer)
                For Each w As Workbook In myListOfWorkbooks
                    listOfTrees.Add(w.AdvTree1)
                    listOfTreeTags.Add(New TreeTagContainer)
                    w.SetWorkbookName(IO.Path.GetFileNameWithoutExtension(aProjectFilePath), aProjectFilePath)
                Next


                myMainTree = New AdvTree
                Dim mainTree As ProjectTree = New ProjectTree(myMainTree, New TreeTagContainer, listOfTrees, listOfTreeTags, "Tree1", myProjectFactory, "")

                Dim myAppVersion As String = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
                ' False marks an existing project, and -1 asks for the version to be read from the
                ' file. The engine name "sqlce" is passed here, and the loaded project's
                ' DatabaseEngine is checked further below.
                myProject = New Project(myProjectFactory, False, aProjectFilePath, New List(Of ProjectTree) From {mainTree}, -1, False, myAppVersion, MINIMUM_SOFTWARE_VERSION_OF_PROJECT, "sqlce", AddressOf ProjectFactory.GetProjectObjectTypeFromID)

                ' A project whose file gave no version keeps -1, so it is treated as version 1 and
                ' goes through the upgrade path.
                If myProject.Version = -1 Then
                    myProject.Version = 1
                End If

                ' On a failed load the window is reset to having no project, and listeners are
                ' notified so the UI reflects that.
                If myProject.LoadSuccessful = False Then
                    MessageBox.Show("Unable to load project.")
                    myProject = Nothing
                    For Each w As Workbook In myListOfWorkbooks
                        w.SetWorkbookName("", "")
                    Next
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProjectLoaded"))
                    Return False
                Else
                    ' True is passed as the second argument when loading the stop times definition
                    ' from the path stored in the project.
                    Call LoadNLSStopTimesDefinition(myProject.NLSStopTimesFilePath, True)

                    ' If upgrading, force a save project
                    If myProject.Version <> 3 Then
                        ' Version 1 is upgraded in memory by the factory, and the load then
                        ' continues with the remaining checks.
                        If myProject.Version = 1 Then
                            myProjectFactory.UpgradeProjectFromV1toV2(myProject)
                        ElseIf myProject.Version = 2 Then
                            ' The project is closed before its file is rewritten. The replacements
                            ' run in order, and the third also applies to the prefix inserted by
                            ' the first.
                            Call CloseProject()
                            Dim prjFileContents As String = IO.File.ReadAllText(aProjectFilePath)
                            prjFileContents = prjFileContents.Replace("=""Project", "=""BrivoVik.Project")
                            prjFileContents = prjFileContents.Replace("Version>2</Version", "Version>3</Version")
                            prjFileContents = prjFileContents.Replace("BrivoVik", "BrivoVik.Desktop")
                            IO.File.WriteAllText(aProjectFilePath, prjFileContents)
                            ' This reopens the rewritten file through this same method, which
                            ' loads it as version 3, and returns the result of that call.
                            Return OpenProject(aProjectFilePath)
                        Else
                            ' Any version other than 1, 2 or 3 is rejected. The partly loaded
                            ' project is destroyed and its trees cleared before the UI is reset.
                            MessageBox.Show("The project is an unsupported version.")
                            myProject.Destructor()
                            myMainTree.Nodes.Clear()
                            myProject = Nothing
                            For Each w As Workbook In myListOfWorkbooks
                                w.SetWorkbookName("", "")
                            Next
                            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProjectLoaded"))
                            Return False
                        End If
                    End If

                    ' Refuses projects whose stored minimum software version is newer than the
                    ' running assembly's version. Cleanup is the same as for an unsupported
                    ' version.
                    If Not VersionNumberFunctions.IsVersionNewerOrEqual(myAppVersion, myProject.MinimumSoftwareVersion) Then
                        MessageBox.Show("This project was created in a new version of BrivoVik and cannot be opened in this version of the software.  Please use version " & myProject.MinimumSoftwareVersion & " or newer to open this project.", "Project version error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        myProject.Destructor()
                        myMainTree.Nodes.Clear()
                        myProject = Nothing
                        For Each w As Workbook In myListOfWorkbooks
                            w.SetWorkbookName("", "")
                        Next
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProjectLoaded"))
                        Return False
                    End If

                    If myProject.DatabaseEngine = "sqlce" Then
                        ' The alert sits at the top right and calls
                        ' HandleOldDatabaseFormatAlertClick when the user clicks it.
                        DevComponents.DotNetBar.Controls.DesktopAlert.Show("You are using our old database format. We recommend you to migrate to a new project. Please click on this message for more information regarding project migration.", ChrW(&HE001).ToString(), eSymbolSet.Material, Color.White, eDesktopAlertColor.Yellow, eAlertPosition.TopRight, 6, 0, AddressOf HandleOldDatabaseFormatAlertClick)

                        ' The size of the database file is read in bytes. For example,
                        ' 3,221,225,472 bytes divided by 1024³ is shown as "3.00" GB in the
                        ' warning.
                        Dim fileLength As ULong = CULng(FileHelperFunctionsWinForms.GetFileSizeNumerical(myProject.ProjectBaseDirectory.Trim("\"c) & "\DatabaseData\HHDatabase.ixberen"))

                        ' The warning appears between DATABASE_SIZE_WARN and DATABASE_SIZE_MAX and
                        ' again at or above DATABASE_SIZE_MAX; smaller files produce no message.
                        If fileLength > DATABASE_SIZE_WARN AndAlso fileLength < DATABASE_SIZE_MAX Then
                            MessageBox.Show("Your project database has reached a size of " & (fileLength / (1024 * 1024 * 1024)).ToString("0.00") & " GB.  The maximum permitted file size is 4 GB.  It is recommended that you delete some old sessions from your project to reduce the size.  Once your project database reaches a size of 4 GB it will no longer be possible to store any new data.  This means that it will not be possible to activate or replay sessions any new sessions that are created.  This is a limitation with the type of database used in the software.  An alternative is being sought to be used in a future version of the software.", "Database size warning", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ElseIf fileLength >= DATABASE_SIZE_MAX Then
                            MessageBox.Show("Your project database has reached a size of " & (fileLength / (1024 * 1024 * 1024)).ToString("0.00") & " GB.  The maximum permitted file size is 4 GB.  It is recommended that you delete some old sessions from your project to reduce the size.  Once your project database reaches a size of 4 GB it will no longer be possible to store any new data.  This means that it will not be possible to activate or replay sessions any new sessions that are created.  This is a limitation with the type of database used in the software.  An alternative is being sought to be used in a future version of the software.", "Database size warning", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Else
                        ' For the other engine, the size and creation date of its database file
                        ' are only logged.
                        Dim databaseSizeInBytes As ULong = CULng(FileHelperFunctionsWinForms.GetFileSizeNumerical(myProject.ProjectBaseDirectory.Trim("\"c) & "\DatabaseData\HHDatabase.ixberen2"))
                        logger.InfoExt("{8A2BC347-D361-4CAE-8EA7-BFAC5D226526}", "databaseSize: " & (databaseSizeInBytes / (1024 * 1024 * 1024)).ToString("0.00") & " GB")

                        Dim creationDate As DateTime = FileHelperFunctionsWinForms.GetFileCreationDate(myProject.ProjectBaseDirectory.Trim("\"c) & "\DatabaseData\HHDatabase.ixberen2")
                        logger.InfoExt("{6A8950AB-754C-4D1B-9C04-3CA9D91EE61A}", "creationDate: " & creationDate)
                    End If

                    ' Listeners are notified only after all version and size checks have passed.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProjectLoaded"))

                    My.Settings.MRU_ProjectPath = myProject.ProjectFilePath
                    ' False tells the auxiliary initialisation that this is an existing project,
                    ' not a new one.
                    Call HandleAuxiliaryProjectInitialisation(False)
                    mySaveProjectTimer.Start()
                    Return True
                End If
            Else
                ' The MRU setting is cleared so a missing file is not offered again as the last
                ' project.
                My.Settings.MRU_ProjectPath = ""

                MessageBox.Show("Unable to locate project file.")
                mySaveProjectTimer.Start()
                Return False
            End If
        Catch ex As Exception
            ' An exception after the Project was built leaves a partial project, which is saved
            ' and closed so the window returns to having no project.
            If myProject IsNot Nothing Then
                Call SaveAndCloseProject()
            End If
            logger.Error(ex, "{13EFA45D-0EAB-4586-829B-BD32AB52D35C}", "Error loading the project.")
            MessageBox.Show("Unable to load project.")
            mySaveProjectTimer.Start()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies every file under sourcePath into destinationPath, keeping the folder structure and
    ''' overwriting files that already exist, while showing a non-modal progress dialog. It returns
    ''' False and shows the error if anything throws. movingProject only chooses the dialog title;
    ''' nothing is deleted here.
    ''' </summary>
    Public Function CopyDirectory(sourcePath As String, destinationPath As String, movingProject As Boolean) As Boolean
        Try
            Dim sourceDir As New DirectoryInfo(sourcePath)

            ' Count total files for progress calculation
            Dim totalFiles As Integer = sourceDir.GetFiles("*", SearchOption.AllDirectories).Length
            ' copiedFiles counts across both loops, so progress reaches 100 when the last root
            ' file is copied.
            Dim copiedFiles As Integer = 0

            ' Show progress dialog - passing False for isModal and movingProject appropriately
            Dim dialogTitle As String = If(movingProject, "Moving Project", "Copying Project")
            ' The dialog is kept in the shared myProgressDialog field, so the Catch block can
            ' close it whatever step failed.
            myProgressDialog = New ProgressDialog(False, dialogTitle)
            myProgressDialog.StartPosition = FormStartPosition.CenterScreen
            myProgressDialog.Show()

            ' Create the destination directory
            Directory.CreateDirectory(destinationPath)

            ' Copy all files in subdirectories first
            For Each subDirectoryPath As String In Directory.GetDirectories(sourcePath, "*", SearchOption.AllDirectories)
                ' DoEvents lets the non-modal dialog repaint during a long copy that runs on the
                ' UI thread.
                Application.DoEvents() ' Keep UI responsive

                Dim subDirInfo As New DirectoryInfo(subDirectoryPath)
                ' The relative part is cut after sourcePath and its separator, so sourcePath must
                ' not end in a separator. For example, source "D:\P" and subfolder "D:\P\Data\X"
                ' give "Data\X" under the destination.
                Dim destDir As String = Path.Combine(destinationPath, subDirInfo.FullName.Substring(sourcePath.Length + 1))

                ' Create the destination subdirectory
                Directory.CreateDirectory(destDir)

                ' Copy files in this subdirectory
                For Each sourceFile As FileInfo In subDirInfo.GetFiles
                    Application.DoEvents() ' Keep UI responsive
                    copiedFiles += 1
                    ' Progress is a whole percentage. For example, 3 of 8 files gives 37.5, which
                    ' CInt rounds to 38. If there are no files, neither loop body runs, so the
                    ' division is never done with a zero total.
                    myProgressDialog.Progress = CInt((copiedFiles / totalFiles) * 100)

                    Dim destFile As String = Path.Combine(destDir, sourceFile.Name)
                    sourceFile.CopyTo(destFile, True)
                Next
            Next

            ' Copy files in the root directory
            For Each sourceFile As FileInfo In sourceDir.GetFiles
                Application.DoEvents() ' Keep UI responsive
                copiedFiles += 1
                myProgressDialog.Progress = CInt((copiedFiles / totalFiles) * 100)

                Dim destFile As String = Path.Combine(destinationPath, sourceFile.Name)
                sourceFile.CopyTo(destFile, True)
            Next

            ' Close the progress dialog
            myProgressDialog.Close()
            myProgressDialog.Dispose()
            myProgressDialog = Nothing

            Return True
        Catch ex As Exception
            ' The field is Nothing if the failure happened before the dialog was created.
            If myProgressDialog IsNot Nothing Then
                myProgressDialog.Close()
                myProgressDialog.Dispose()
                myProgressDialog = Nothing
            End If
            MessageBox.Show($"Error copying directory: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies a project from OneDrive to the BrivoVik projects folder
    ''' </summary>
    ''' <param name="sourceProjectPath">Full path to the .hhproj file in OneDrive</param>
    ''' <param name="movingProject">If True then the original project will be moved, if False it remains intact</param>
    Public Function CopyProjectToBrivoVikFolder(sourceProjectPath As String, movingProject As Boolean) As String
        Try
            If Not File.Exists(sourceProjectPath) Then
                MessageBox.Show($"Source project folder not found: {sourceProjectPath}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End If

            ' Get the project folder name from the path
            Dim projectName = Path.GetFileNameWithoutExtension(sourceProjectPath.TrimEnd(Path.DirectorySeparatorChar))
            Dim destinationFolder = Path.Combine(Global.BrivoVik.Core.Globals.MY_HOME_FOLDER, "Projects", projectName)

            ' Check if destination already exists
            If Directory.Exists(destinationFolder) Then
                ' The default button is No, so pressing Enter keeps the existing folder and
                ' returns Nothing.
                Dim result = MessageBox.Show(
                    $"Project '{projectName}' already exists in BrivoVik Projects folder.{vbCrLf}{vbCrLf}" &
                    $"Do you want to replace it?",
                    "Project Already Exists",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Warning,
                    MessageBoxDefaultButton.Button2)

                If result = DialogResult.No Then Return Nothing

                ' Attributes are reset on the existing folder, its immediate files and its
                ' immediate subdirectories before the recursive delete, so the replacement can be
                ' copied in.
                Dim dirInfo = New DirectoryInfo(destinationFolder)

                ' Remove read-only from the directory itself
                dirInfo.Attributes = FileAttributes.Normal
                ' Remove read-only from all files in the directory
                For Each fileItem As FileInfo In dirInfo.GetFiles()
                    fileItem.Attributes = FileAttributes.Normal
                Next
                ' Remove read-only from all subdirectories as well
                For Each subDir As DirectoryInfo In dirInfo.GetDirectories()
                    subDir.Attributes = FileAttributes.Normal
                Next

                Directory.Delete(destinationFolder, True)
            End If

            ' Copy the project folder
            CopyDirectory(IO.Path.GetDirectoryName(sourceProjectPath), destinationFolder, movingProject)

            ' The returned file name is the project name plus ".hhproj". For example, "Alpha"
            ' gives "...\Projects\Alpha\Alpha.hhproj".
            Return destinationFolder & Path.DirectorySeparatorChar & projectName & ".hhproj"
        Catch ex As Exception
            logger.Error(ex, "{25D65DEA-5E5E-48A3-9B2E-979F9421A262}", $"Error copying project: {ex.Message}")
            MessageBox.Show($"Error copying project: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Returns the free space of the drive holding filePath, in MiB, or -1 when no drive name
    ''' matches the path's root.
    ''' </summary>
    Private Function GetFreeSpaceOnDrive(filePath As String) As Long
        ' FileInfo turns a relative path into a full path, so GetPathRoot returns a drive root
        ' such as "C:\". That matches the form of DriveInfo.Name.
        Dim rootPath As String = Path.GetPathRoot(New FileInfo(filePath).FullName)
        For Each drive As DriveInfo In DriveInfo.GetDrives()
            If drive.Name = rootPath Then
                ' The byte count is divided by 1024², so 5,368,709,120 free bytes becomes 5120.
                Return CLng(drive.AvailableFreeSpace / (Math.Pow(1024, 2)))
            End If
        Next
        Return -1 ' Return -1 if the drive is not found
    End Function

    ''' <summary>
    ''' Called when the old-format database alert is clicked. It opens the migration help page in
    ''' the default browser, and if launching fails it logs the error and shows the page address so
    ''' the user can open it by hand.
    ''' </summary>
    Public Sub HandleOldDatabaseFormatAlertClick()
        Try
            ProcessHelpers.StartProcessWithShell("https://help.brivovik.com/article/175-switching-project")
        Catch ex As Exception
            logger.Error(ex, "{CE66091E-AE7A-4049-B5AD-AD8B2320F116}", "Error launching migrating project Help file")
            MessageBox.Show("Unable to launch the Help web page. Please open an Internet browser and load the page https://help.brivovik.com/article/175-switching-project", "Cannot launch Help", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

#End Region

End Class
