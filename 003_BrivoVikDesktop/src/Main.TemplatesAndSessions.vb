Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core.DB.Abstracts
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BeldeVel.Core.Logging
Imports NLog
Imports BrivoVik.ProjectFramework
Imports BeldeVel.Core.Helpers
Imports System.Threading
Imports BrivoVik.Core
Imports BeldeVel.Core.NETCore.Threading
Imports System.Threading.Tasks
Imports BrivoVik.DataGridHelpers

''' <summary>
''' The main project interface class
''' </summary>
''' <remarks></remarks>
Partial Public Class Main
    Implements IUIUpdateControl
    Implements INotifyPropertyChanged

#Region "Private members"

#End Region

#Region "Replay code"


    ''' <summary>
    ''' The connection protocol and additional connection information always come from the given
    ''' championship; only the file decides which replay path is used and which database engine
    ''' string ("sqlce" or "sqlite") is passed.
    ''' </summary>
    Private Sub LoadReplayFromFile(aChampionship As ChampionshipProjectItem, filePath As String)
        Dim connectionProtocol As Guid = aChampionship.ConnectionProtocolID

        Dim FileNameOnly As String = System.IO.Path.GetFileName(filePath)

        ' When the helper reports the file cannot be opened for write, the user is told it may be
        ' open elsewhere and no replay is started for any extension.
        If BeldeVel.Core.WinForms.Helpers.FileHelperFunctionsWinForms.FileCanBeOpenedForWrite(filePath) = False Then
            HandleShowMessageBoxToUser("Unable to open replay file.  It may be open in another program.", "Cannot open replay file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' The extension picks the loader. Any extension not listed, including none, falls through
        ' to StartReplayFromTextFile.
        Select Case System.IO.Path.GetExtension(filePath)
            Case ".sdf"
                ' A .sdf file is opened as a whole through the sqlce engine, and Guid.Empty is
                ' passed where the other database branches pass a chosen session ID.
                StartReplayFromDatabase(FileNameOnly, "DataSource='" & filePath & "';Max Database Size=4091", Guid.Empty, connectionProtocol, aChampionship.AdditionalConnectionInformation, "sqlce")
            Case ".ixberen", ".ixberen2"
                Dim allSessionSelectionInformation As List(Of BrivoVik.Core.SessionInformation.SessionSelectionInformationClass)
                If System.IO.Path.GetExtension(filePath) = ".ixberen2" Then
                    allSessionSelectionInformation = Core.SessionInformation.GetAllSessionsFromDatabase_SQLite(filePath)
                Else
                    Throw New NotImplementedException()
                End If
                ' A Nothing session list ends the method without a dialog. Otherwise the user
                ' picks one session from those read out of the file.
                If allSessionSelectionInformation Is Nothing = False Then
                    Dim selectSessionToImport As New SelectSessionToImport(allSessionSelectionInformation)

                    ' Cancelling the picker starts nothing.
                    If selectSessionToImport.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        'ok clicked
                        Dim possibleOverrideFilePath As String = System.IO.Path.GetDirectoryName(filePath) & "\" & selectSessionToImport.SelectedSessionID.ToString & ".hhreplay"
                        ' A .hhreplay file named after the chosen session ID, in the same folder
                        ' as the database, is used in place of the database. For example, picking
                        ' session X from C:\R\a.ixberen2 first looks for C:\R\X.hhreplay.
                        If IO.File.Exists(possibleOverrideFilePath) = True Then
                            StartReplayFromDatabaseTextFile(FileNameOnly, possibleOverrideFilePath, connectionProtocol, aChampionship.AdditionalConnectionInformation)
                        Else
                            If System.IO.Path.GetExtension(filePath) = ".ixberen2" Then
                                ' Without that file the chosen session is replayed straight from
                                ' the SQLite database, with a connection string holding only the
                                ' data source.
                                StartReplayFromDatabase(FileNameOnly, "DataSource='" & filePath & "';", selectSessionToImport.SelectedSessionID, connectionProtocol, aChampionship.AdditionalConnectionInformation, "sqlite")
                            Else
                                StartReplayFromDatabase(FileNameOnly, "DataSource='" & filePath & "';Max Database Size=4091", selectSessionToImport.SelectedSessionID, connectionProtocol, aChampionship.AdditionalConnectionInformation, "sqlce")
                            End If

                        End If

                    End If
                End If
            Case ".hht" 'replay file
                MessageBox.Show("hht isn't supported anymore. Please contact support@vendor.example")
            Case ".hhreplay"
                ' A .hhreplay file is replayed directly, with no session picker.
                StartReplayFromDatabaseTextFile(FileNameOnly, filePath, connectionProtocol, aChampionship.AdditionalConnectionInformation)
            Case Else
                StartReplayFromTextFile(FileNameOnly, filePath, connectionProtocol, aChampionship.AdditionalConnectionInformation)
        End Select

    End Sub

#End Region

#Region "Advanced Project Functions"
    ''' <summary>
    ''' Does nothing when no project is loaded or the user cancels the name form.
    ''' </summary>
    Public Sub SaveCurrentProjectAsTemplate()
        If myProject Is Nothing = False Then
            Dim frm As New TemplateProjectNameForm()
            If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' The project is saved before copying so the folders on disk hold the current
                ' state of every item.
                SaveProjectAndAll()
                ' For a template named T the target is Documents\BrivoVik\Template Projects\T.
                ' CreateDirectory does not fail when that folder already exists.
                Dim fileToSaveIn As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\BrivoVik\Template Projects\" & frm.TemplateName
                System.IO.Directory.CreateDirectory(fileToSaveIn)

                ' Each tree folder is copied only if its directory exists on disk. The fixed
                ' subfolder names used here are the names ApplyTemplateProject looks for, so a
                ' rename on one side must be made on the other.
                If System.IO.Directory.Exists(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "CarConfig"))) = True Then
                    BeldeVel.Core.NETStandard.Helpers.FileHelperFunctions.CopyDirectory(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "CarConfig")), fileToSaveIn & "\Car Configuration")
                End If

                If System.IO.Directory.Exists(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "CategoryConfig"))) = True Then
                    BeldeVel.Core.NETStandard.Helpers.FileHelperFunctions.CopyDirectory(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "CategoryConfig")), fileToSaveIn & "\Category Configuration")
                End If

                If System.IO.Directory.Exists(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "TyreManu"))) = True Then
                    BeldeVel.Core.NETStandard.Helpers.FileHelperFunctions.CopyDirectory(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "TyreManu")), fileToSaveIn & "\Tyre Manufacturer")
                End If

                If System.IO.Directory.Exists(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "TrackProjItems"))) = True Then
                    BeldeVel.Core.NETStandard.Helpers.FileHelperFunctions.CopyDirectory(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "TrackProjItems")), fileToSaveIn & "\Tracks")
                End If

                ' Scoreboard templates keep the same name on disk as their tree folder ID.
                If System.IO.Directory.Exists(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "Scoreboard Templates"))) = True Then
                    BeldeVel.Core.NETStandard.Helpers.FileHelperFunctions.CopyDirectory(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "Scoreboard Templates")), fileToSaveIn & "\Scoreboard Templates")
                End If

                If System.IO.Directory.Exists(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "LayoutRootNode"))) = True Then
                    BeldeVel.Core.NETStandard.Helpers.FileHelperFunctions.CopyDirectory(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "LayoutRootNode")), fileToSaveIn & "\Layouts")
                End If

                ' Report profiles, car filters and Excel export profiles follow the same pattern.
                ' Their subfolders come back in through RecursiveImportFromTemplate.
                If System.IO.Directory.Exists(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "ReportProfiles"))) = True Then
                    BeldeVel.Core.NETStandard.Helpers.FileHelperFunctions.CopyDirectory(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "ReportProfiles")), fileToSaveIn & "\Report Profiles")
                End If

                If System.IO.Directory.Exists(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "CarFilters"))) = True Then
                    BeldeVel.Core.NETStandard.Helpers.FileHelperFunctions.CopyDirectory(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "CarFilters")), fileToSaveIn & "\Car Filters")
                End If

                If System.IO.Directory.Exists(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "LiveExcelExportProfiles"))) = True Then
                    BeldeVel.Core.NETStandard.Helpers.FileHelperFunctions.CopyDirectory(myProject.GetFolderPath("Tree1", myProject.GetFolderNodeById("Tree1", "LiveExcelExportProfiles")), fileToSaveIn & "\Excel Export Profiles")
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Expects myProject to be set, because every step reads its tree. TrimEnd lets the caller pass
    ''' the folder with or without a trailing backslash. Both "C:\T\" and "C:\T" give "C:\T\Tracks".
    ''' The import order differs from the copy order: tyre manufacturers, categories and cars come
    ''' first.
    ''' </summary>
    Public Sub ApplyTemplateProject(aDirectory As String)
        If System.IO.Directory.Exists(aDirectory.TrimEnd("\"c) & "\Tyre Manufacturer") = True Then
            RecursiveImportFromTemplate(myProject.GetFolderNodeById("Tree1", "TyreManu"), GetType(TyreManufacturerItem), aDirectory.TrimEnd("\"c) & "\Tyre Manufacturer")
        End If

        ' Categories are imported flat. Only files directly in the folder are read, and subfolders
        ' are ignored.
        If System.IO.Directory.Exists(aDirectory.TrimEnd("\"c) & "\Category Configuration") = True Then
            Dim dirInfo As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(aDirectory.TrimEnd("\"c) & "\Category Configuration")
            For Each file As System.IO.FileInfo In dirInfo.GetFiles
                ' A file named exactly "Unknown.cat" is skipped. Every other category file is
                ' imported.
                If file.Name <> "Unknown.cat" Then
                    myProject.ImportItem("Tree1", myProject.GetFolderNodeById("Tree1", "CategoryConfig"), file.FullName, GetType(CategoryProjectItem))
                End If
            Next
        End If

        ' Car configurations are also imported flat, without the "~" filter used for the recursive
        ' folders.
        If System.IO.Directory.Exists(aDirectory.TrimEnd("\"c) & "\Car Configuration") = True Then
            Dim dirInfo As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(aDirectory.TrimEnd("\"c) & "\Car Configuration")
            For Each file As System.IO.FileInfo In dirInfo.GetFiles
                myProject.ImportItem("Tree1", myProject.GetFolderNodeById("Tree1", "CarConfig"), file.FullName, GetType(CarProjectItem))
            Next
        End If

        ' Each remaining folder keeps its subfolder structure through RecursiveImportFromTemplate,
        ' with the item type telling ImportItem what to build.
        If System.IO.Directory.Exists(aDirectory.TrimEnd("\"c) & "\Tracks") = True Then
            RecursiveImportFromTemplate(myProject.GetFolderNodeById("Tree1", "TrackProjItems"), GetType(TrackProjectItem), aDirectory.TrimEnd("\"c) & "\Tracks")
        End If

        If System.IO.Directory.Exists(aDirectory.TrimEnd("\"c) & "\Scoreboard Templates") = True Then
            RecursiveImportFromTemplate(myProject.GetFolderNodeById("Tree1", "Scoreboard Templates"), GetType(UIScoreboard), aDirectory.TrimEnd("\"c) & "\Scoreboard Templates")

        End If

        If System.IO.Directory.Exists(aDirectory.TrimEnd("\"c) & "\Layouts") = True Then
            RecursiveImportFromTemplate(myProject.GetFolderNodeById("Tree1", "LayoutRootNode"), GetType(LayoutProjectObject), aDirectory.TrimEnd("\"c) & "\Layouts")
        End If

        If System.IO.Directory.Exists(aDirectory.TrimEnd("\"c) & "\Report Profiles") = True Then
            RecursiveImportFromTemplate(myProject.GetFolderNodeById("Tree1", "ReportProfiles"), GetType(ReportProfileControl), aDirectory.TrimEnd("\"c) & "\Report Profiles")
        End If

        If System.IO.Directory.Exists(aDirectory.TrimEnd("\"c) & "\Car Filters") = True Then
            RecursiveImportFromTemplate(myProject.GetFolderNodeById("Tree1", "CarFilters"), GetType(BrivoVik.WinFormsControls.Filtering.FilterObject), aDirectory.TrimEnd("\"c) & "\Car Filters")
        End If

        If System.IO.Directory.Exists(aDirectory.TrimEnd("\"c) & "\Excel Export Profiles") = True Then
            RecursiveImportFromTemplate(myProject.GetFolderNodeById("Tree1", "LiveExcelExportProfiles"), GetType(LiveExcelExportProfile), aDirectory.TrimEnd("\"c) & "\Excel Export Profiles")
        End If
    End Sub

    ''' <summary>
    ''' Depth first. The files at one level are imported under aRootNode before any of its
    ''' subfolders are visited.
    ''' </summary>
    Private Sub RecursiveImportFromTemplate(aRootNode As DevComponents.AdvTree.Node, aProjectObjectType As Type, aRootPath As String)
        Dim dirInfo As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(aRootPath)

        For Each file As System.IO.FileInfo In dirInfo.GetFiles
            ' Files whose names begin with "~" are skipped. "~Layout.lay" is ignored while
            ' "Layout.lay" is imported.
            If file.Name.Chars(0) <> "~" Then
                myProject.ImportItem("Tree1", aRootNode, file.FullName, aProjectObjectType)
            End If
        Next

        For Each dir As System.IO.DirectoryInfo In dirInfo.GetDirectories
            ' Each subdirectory becomes a new folder node under aRootNode, named after the
            ' directory and sorting its children alphabetically. The recursive call then imports
            ' that directory's files into the new node.
            Dim newNode = myProject.AddNewFolder("Tree1", dir.Name, ProjectUtilities.GenerateNodeIndexList(aRootNode), ProjectFolderChildSortMode.Alphabetical)
            RecursiveImportFromTemplate(newNode, aProjectObjectType, dir.FullName)
        Next
    End Sub


#End Region

#Region "Data distrubtion"
    Public Function GetNewCategoryCorrelationItem() As CategoryProjectItem
        ' New category items share the data distribution's UIUpdateManager rather than getting one
        ' of their own.
        Return New CategoryProjectItem(myDataDistribution.UIUpdateManager)
    End Function

    Public Function GetNewTyreManufacturerItem() As TyreManufacturerItem
        ''We now pass in a UIUpdateMessageManager
        Return New TyreManufacturerItem(myDataDistribution.UIUpdateManager)
    End Function

    ''' <summary>
    ''' The new filter is registered as an IUIUpdateControl with the data distribution before it is
    ''' handed back.
    ''' </summary>
    Public Function GetNewFilterObject() As WinFormsControls.Filtering.FilterObject
        Dim newFilterObject As New WinFormsControls.Filtering.FilterObject
        ''register with the datadistribution
        myDataDistribution.RegisterIUIUpdateControl(newFilterObject)
        Return newFilterObject
    End Function
#End Region

#Region "Timer Event Handlers"

    ''' <summary>
    ''' Each tick inverts myFlashFlag and hands the same value to every workbook, so flashing
    ''' elements alternate state from one tick to the next.
    ''' </summary>
    Private Sub HandleFlashTimerTick()
        Try
            myFlashFlag = Not myFlashFlag
            For Each aWorkbook As Workbook In myListOfWorkbooks
                aWorkbook.HandleFlashTimerTick(myFlashFlag)
            Next

            ''handle our bulk UI update message queuing
            If myCurrentBulkMessage.ListOfUIUpdateMessages.Count > 0 Then
                ' The pending batch is swapped for an empty one before it is dispatched. Messages
                ' queued from here on land in the new batch, and the dispatched one is no longer
                ' added to.
                Dim prevMessage As BulkRefreshDataUIUpdateMessage = myCurrentBulkMessage
                myCurrentBulkMessage = New BulkRefreshDataUIUpdateMessage
                ''must receive a new instance of the class as if it changes the value on us we end up with numerous copies of the same message stacking up in a class
                ReceiveUIUpdateMessage(prevMessage)
            End If

        Catch ex As System.Exception
            ' An exception is logged and not rethrown, so a failing tick does not escape to the
            ' timer's caller.
            logger.Error(ex, "{A5876B32-E1E1-4725-8338-501A30A5A239}", "Error in Main.HandleFlashTimerTick")
        End Try
    End Sub

    ''' <summary>
    ''' Saves only when a save was requested and a project is loaded.
    ''' </summary>
    Private Sub HandleSaveProjectTimer()
        If myIsSaveRequired = True AndAlso myProject Is Nothing = False Then
            If myProject.SaveProject(True) = False Then
                MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.", "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            ' The flag is cleared even after a failed save, so a failure shows one message and is
            ' not retried until a save is requested again.
            myIsSaveRequired = False
        End If
    End Sub
#End Region

#Region "New session  and our current session"
    ''' <summary>
    ''' Keeps at most one node under Sessions marked "CurrentSession".
    ''' HandleUpdateCurrentSessionProjectItemOnUI finds the session to rename through this marker.
    ''' </summary>
    Private Sub ActivateSessionNode(aNode As DevComponents.AdvTree.Node)
        'Deselect all existing
        myProject.ClearActiveNodes("Tree1", myProject.GetFolderNodeById("Tree1", "Sessions"), "CurrentSession")
        'Set this new node to active
        myProject.SetNodeAsActive("Tree1", aNode, "CurrentSession")
    End Sub

    Private Sub ResetExtraTime()
        ' The message is queued in myListOfMessagesForBroadcast instead of being sent here.
        ' Session length and lap count come from the user options, and each call uses a fresh
        ' Guid.
        myListOfMessagesForBroadcast.Add(New UserDefinedSessionLengthUIUpdateMessage(Guid.Empty, Guid.NewGuid, UserOptions.GetInstance.SessionLength, 0, UserOptions.GetInstance.NumberOfLapsInSession))
    End Sub


    Private Sub HandleAddNewSessionProjectItem(aSessionID As Guid, aSessionName As String, aSessionNameFromNetwork As String, aSessionProtocolID As Guid,
                                               aSessionStartTime As Date, aSessionIdFromNetwork As String)
        ' Without a sync context the work runs on the calling thread. Send blocks the caller until
        ' the UI thread has finished, so the session is in the list and the tree when this
        ' returns.
        If UISyncContext Is Nothing = True Then
            HandleAddNewSessionProjectItemOnUI(aSessionID, aSessionName, aSessionNameFromNetwork, aSessionProtocolID, aSessionStartTime, aSessionIdFromNetwork)
        Else
            'we are using .send here as the following commands disable the automatic dgv selection change - Apparently has something to do with starting a new thread with a task within SaveCurrentSession().
            UISyncContext.Send(Sub() HandleAddNewSessionProjectItemOnUI(aSessionID, aSessionName, aSessionNameFromNetwork, aSessionProtocolID, aSessionStartTime, aSessionIdFromNetwork), Nothing)
        End If
    End Sub

    Private Sub HandleAddNewSessionProjectItemOnUI(aSessionID As Guid, aSessionName As String, aSessionNameFromNetwork As String, aSessionProtocolID As Guid,
                                     aSessionStartTime As Date, aSessionIdFromNetwork As String)
        Try
            ' Auto export runs only when its form exists and is enabled and there is an earlier
            ' session to export. The first session of a run exports nothing.
            If myAutoReplayExportForm Is Nothing = False AndAlso
               myAutoReplayExportForm.IsEnabled = True AndAlso
               myListOfSessionProjectItems.Count > 0 Then

                ''capture the previous session before adding the new one
                Dim previousSession = myListOfSessionProjectItems.Last
                ' The folder, connection string and replay path are read here on the UI thread and
                ' passed in, so the background task does not read the form or project for them.
                Dim exportFolder = myAutoReplayExportForm.ExportFolder
                Dim dbConnString = GetDatabaseConnectionString(myProject.DatabaseEngine)
                ' For example, session ID X in project folder P gives P\DatabaseData\X.hhreplay.
                Dim replaySource = System.IO.Path.Combine(myProject.ProjectBaseDirectory, "DatabaseData", previousSession.SessionID.ToString & ".hhreplay")

                ''Export can take several seconds for large sessions - run off the UI thread
                Task.Run(Sub()
                             ' The task is not awaited. Export errors are caught and reported
                             ' inside AutoExportPreviousSession.
                             AutoExportPreviousSession(previousSession, exportFolder, dbConnString, replaySource)
                         End Sub)
            End If

            Dim newSession As New SessionProjectItem(myDataDistribution.DatabaseSharedMem, aSessionID, aSessionName, aSessionNameFromNetwork, aSessionProtocolID,
                                                     aSessionStartTime, aSessionIdFromNetwork)

            ' The new session is added to the list after the export capture above, so Last still
            ' pointed at the previous session.
            myListOfSessionProjectItems.Add(newSession)

            ' AddNewItem can return a node whose text is not the requested name. In that case the
            ' node text is what gets written to the database below.
            Dim mySessionNode = myProject.AddNewItem("Tree1", myProject.GetFolderNodeById("Tree1", "Sessions"), newSession.Name, newSession)

            'need to match the node text and session name
            If mySessionNode.Text <> aSessionName Then
                myDataDistribution.DatabaseSharedMem.AddUpdateMessageToQueue(New DB_GeneralUpdateMessage("SessionTable", "UserAppliedSessionName=@SessionName", "ID=@ID", {New GenericParameter("@SessionName", mySessionNode.Text), New GenericParameter("@ID", aSessionID.ToString)}))
            End If

            ' The new node becomes the current session, and then the user-defined session length
            ' is reset for it.
            ActivateSessionNode(mySessionNode)
            ResetExtraTime()

        Catch ex As System.Exception
            ' The error is rethrown after logging so the failure is not hidden from the caller.
            logger.Error(ex, "{4575560E-C343-4894-AE13-4CB02A4B53DB}", "Error creating new session project item.")
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a pool thread started by HandleAddNewSessionProjectItemOnUI.
    ''' </summary>
    Private Sub AutoExportPreviousSession(session As SessionProjectItem, exportFolder As String, dbConnString As String, replaySourcePath As String)
        'Sanitize the session name for use as a filename
        Dim safeName = String.Join("_", session.SessionName.Split(System.IO.Path.GetInvalidFileNameChars()))
        Dim exportFilePath = System.IO.Path.Combine(exportFolder, $"{safeName}.hhreplay")
        ' When that name is taken the session ID is appended, as in "Race 1_2_X.hhreplay". If that
        ' second name also exists, Copy below overwrites it.
        If IO.File.Exists(exportFilePath) Then exportFilePath = System.IO.Path.Combine(exportFolder, $"{safeName}_{session.SessionID}.hhreplay")

        Try
            If IO.File.Exists(replaySourcePath) Then
                ''Replay file already on disk in the project DatabaseData folder - use it directly.
                IO.File.Copy(replaySourcePath, exportFilePath, True)
            Else
                ''Fall back to a DB export (replay file missing or not yet flushed to disk).
                Dim exportHelper As New Core.RawMessageExport()
                ' The export reads the session from the database with its protocol ID and writes
                ' straight to the target path.
                exportHelper.ProcessExport(dbConnString, session.SessionID, session.SessionProtocolID, exportFilePath, True)
            End If

            logger.Info("{3A6F8B2C-1D4E-4F7A-9C5B-2E8D1A0F3B6C}", $"Auto replay export complete: {exportFilePath}")

            ' The null-conditional call skips the notice if the form field is Nothing by the time
            ' the export ends.
            myAutoReplayExportForm?.NotifyExportCompleted(session.SessionName, exportFilePath)

        Catch ex As Exception
            logger.Error(ex, "{7D2E5A9B-4C1F-4B8E-A3D6-0F5C2B7E4A1D}", $"Auto replay export failed for session '{session.SessionName}'.")
            myAutoReplayExportForm?.NotifyExportFailed(session.SessionName, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Same dispatch rule as HandleAddNewSessionProjectItem. With a sync context the caller waits
    ''' until the UI work is done.
    ''' </summary>
    Private Sub HandleUpdateCurrentSessionProjectItem(aSessionName As String, aSessionNameFromNetwork As String, aSessionIdFromNetwork As String)
        If UISyncContext Is Nothing = True Then
            HandleUpdateCurrentSessionProjectItemOnUI(aSessionName, aSessionNameFromNetwork, aSessionIdFromNetwork)
        Else
            'we are using .send here as the following commands disable the automatic dgv selection change - Apparently has something to do with starting a new thread with a task within SaveCurrentSession().
            UISyncContext.Send(Sub() HandleUpdateCurrentSessionProjectItemOnUI(aSessionName, aSessionNameFromNetwork, aSessionIdFromNetwork), Nothing)
        End If
    End Sub

    Private Sub HandleUpdateCurrentSessionProjectItemOnUI(aSessionName As String, aSessionNameFromNetwork As String, aSessionIdFromNetwork As String)
        ' Works only on the node marked "CurrentSession". With no such node nothing is renamed or
        ' stored.
        Dim mySessionNode As DevComponents.AdvTree.Node = myProject.GetActiveNode("Tree1", myProject.GetFolderNodeById("Tree1", "Sessions"), "CurrentSession")
        'find our current node
        If mySessionNode Is Nothing = False Then
            'we now need to replace the underlying item
            Dim currentItem As IProjectObject = myProject.OpenItem(mySessionNode)
            ' Only a SessionProjectItem is renamed. Any other item under the marker is left alone.
            If TypeOf currentItem Is SessionProjectItem Then
                myProject.RenameItem("Tree1", currentItem.InMemoryID, aSessionName)
                ' When the rename does not produce the requested name, the item's actual name is
                ' written to the database as the user-applied name. This keeps the stored name and
                ' the tree in step.
                If DirectCast(currentItem, SessionProjectItem).Name <> aSessionName Then
                    myDataDistribution.DatabaseSharedMem.AddUpdateMessageToQueue(New DB_GeneralUpdateMessage("SessionTable", "UserAppliedSessionName=@SessionName", "ID=@ID", {New GenericParameter("@SessionName", DirectCast(currentItem, SessionProjectItem).Name), New GenericParameter("@ID", DirectCast(currentItem, SessionProjectItem).SessionID.ToString)}))
                End If

                ' The network name and ID are stored whatever the outcome of the rename.
                DirectCast(currentItem, SessionProjectItem).SessionNameFromNetwork = aSessionNameFromNetwork
                DirectCast(currentItem, SessionProjectItem).SessionIDFromNetwork = aSessionIdFromNetwork
            End If
        End If
    End Sub
#End Region

    Public ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID
        Get
            Return myControlID
        End Get
    End Property

    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests

    End Function

    ''' <summary>
    ''' The flash flag is not used here. Only the session status message is passed on.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
        HandleSessionStatusUIUpdateMessage(aSessionUIUpdateMessage)
    End Sub

End Class
