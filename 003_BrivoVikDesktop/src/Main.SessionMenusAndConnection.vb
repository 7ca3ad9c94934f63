' Handles the session tree's context menu (replay, recover, export, copying track loops, deleting)
' and the start of a new data connection. Each menu handler finds the right-clicked tree through
' the menu item's owning ContextMenuStrip, maps its selected node to a project item with
' myProject.OpenItem, and acts only on SessionProjectItem results. Replay, replay export and
' delete all use the same per-session file,
' ProjectBaseDirectory\DatabaseData\<SessionID>.hhreplay, and fall back to the project database
' when it is absent. HandleCreateConnectionEvent disables the connect button before calling
' myDataDistribution.StartCommunication, and SetConnectButtonEnabled, passed as the completion
' callback, turns it back on.
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports System.Text
Imports BrivoVik.Core.Definitions
Imports BrivoVik.ProjectFramework
Imports BeldeVel.ProjectFramework.Definitions
Imports BeldeVel.Core.NETStandard.Extensions
Imports DevComponents.DotNetBar.Rendering
Imports System.ComponentModel
Imports BeldeVel.Core.NETStandard.Logging

Partial Public Class Main
    Implements IUIUpdateControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Replays the selected session, preferring its stored .hhreplay file over the database.
    ''' Sessions without a protocol ID are refused with a message. When no championship item is
    ''' active, nothing happens and no message is shown.
    ''' </summary>
    Public Sub HandleContextMenuReplaySession(sender As Object, e As System.EventArgs)

        Dim s = TryCast(sender, ToolStripMenuItem)

        ' The menu item's Owner is the ContextMenuStrip, whose SourceControl is the tree that was
        ' right-clicked, so SelectedNode is the node the menu was opened on.
        Dim node = CType(CType(s.Owner, ContextMenuStrip).SourceControl, DevComponents.AdvTree.AdvTree).SelectedNode

        ' Items that are not SessionProjectItem fall through the check below and nothing is done.
        Dim item = myProject.OpenItem(node)

        If TypeOf item Is SessionProjectItem Then

            Dim spi As SessionProjectItem = CType(item, SessionProjectItem)
            ' The protocol ID is passed to both replay paths below, so a session whose ID is
            ' Guid.Empty stops here.
            If spi.SessionProtocolID = Guid.Empty Then
                MessageBox.Show("This session cannot be replayed.", "Cannot replay session", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' The championship item supplies the AdditionalConnectionInformation handed to the
            ' replay.
            Dim cpi As ChampionshipProjectItem = GetActiveChampionshipProjectItem()

            If cpi IsNot Nothing Then

                'Get file path
                Dim replayFilePath = myProject.ProjectBaseDirectory & "\DatabaseData\" & spi.SessionID.ToString & ".hhreplay"

                'Check if file exists
                If IO.File.Exists(replayFilePath) Then
                    StartReplayFromDatabaseTextFile(spi.Name, replayFilePath, spi.SessionProtocolID, cpi.AdditionalConnectionInformation)
                Else
                    ' The database path needs both a connection string built for the project's
                    ' engine and the engine itself.
                    StartReplayFromDatabase(spi.Name, GetDatabaseConnectionString(myProject.DatabaseEngine), spi.SessionID, spi.SessionProtocolID, cpi.AdditionalConnectionInformation, myProject.DatabaseEngine)
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Recovery is refused for sessions with an empty protocol ID. This handler reports that
    ''' through HandleShowMessageBoxToUser rather than MessageBox directly.
    ''' </summary>
    Public Sub HandleContextMenuRecoverDatabase(sender As Object, e As System.EventArgs)

        Dim s = TryCast(sender, ToolStripMenuItem)

        Dim node = CType(CType(s.Owner, ContextMenuStrip).SourceControl, DevComponents.AdvTree.AdvTree).SelectedNode

        Dim item = myProject.OpenItem(node)

        If TypeOf item Is SessionProjectItem Then

            Dim spi As SessionProjectItem = CType(item, SessionProjectItem)

            If spi.SessionProtocolID = Guid.Empty Then
                HandleShowMessageBoxToUser("This session cannot be recovered.", "Cannot recover")
                Exit Sub
            End If

            ' The empty string and -1 are passed as they stand. Completion is routed to
            ' myDataDistribution.DatabaseRecoverBackgroundWorkerFinished.
            RecoverSession(spi, "", -1, AddressOf myDataDistribution.DatabaseRecoverBackgroundWorkerFinished)

        End If

    End Sub

    ''' <summary>
    ''' Exports a session as a .hhreplay file. If the stored replay file exists it is copied as it
    ''' is; otherwise RawMessageExport rebuilds the file from the database. An empty save path is
    ''' treated as no choice and exports nothing.
    ''' </summary>
    Public Sub HandleContextMenuExportReplay(sender As Object, e As System.EventArgs)

        Dim s = TryCast(sender, ToolStripMenuItem)

        Dim node = CType(CType(s.Owner, ContextMenuStrip).SourceControl, DevComponents.AdvTree.AdvTree).SelectedNode

        Dim item = myProject.OpenItem(node)

        If TypeOf item Is SessionProjectItem Then

            Dim filePath As String = BeldeVel.Core.WinForms.Helpers.FileHelperFunctionsWinForms.GetSaveFilePath("BrivoVik Replay (*.hhreplay)|*.hhreplay", ".hhreplay", "", True, CType(item, SessionProjectItem).SessionName & ".hhreplay")

            Dim spi As SessionProjectItem = CType(item, SessionProjectItem)

            If filePath <> "" Then

                Dim sessionID = spi.SessionID

                Dim replayFilePath = myProject.ProjectBaseDirectory & "\DatabaseData\" & spi.SessionID.ToString & ".hhreplay"

                'Check if file exists
                If IO.File.Exists(replayFilePath) Then
                    Try
                        ' The overwrite flag is True, so a file already at the chosen destination
                        ' is replaced.
                        IO.File.Copy(replayFilePath, filePath, True)
                        'Copy file to destination
                    Catch ex As Exception
                        ' The GUID string identifies this log call site; each failure path logs,
                        ' shows an error and exits before the success message.
                        logger.Error(ex, "{4877376F-BB50-40DA-80D5-976DFE5F296D}", "Error copying HHREPLAY file.")

                        MessageBox.Show("There was an error exporting the session.", "Error exporting session", MessageBoxButtons.OK, MessageBoxIcon.Error)

                        Exit Sub
                    End Try
                Else
                    Try
                        Dim exporter As New RawMessageExport()
                        ' The final True here, compared with False in the plain-text export
                        ' further down, is the only argument that differs between the two
                        ' RawMessageExport calls.
                        exporter.ProcessExport(GetDatabaseConnectionString(myProject.DatabaseEngine), sessionID, spi.SessionProtocolID, filePath, True)

                    Catch ex As Exception

                        logger.Error(ex, "{EBD62C5F-C3B6-4FDC-805A-91D73B0695C1}", "Error exporting HHREPLAY file.")

                        MessageBox.Show("There was an error exporting the session.", "Error exporting session", MessageBoxButtons.OK, MessageBoxIcon.Error)

                        Exit Sub
                    End Try

                End If

                MessageBox.Show("The session has been successfully exported.", "Export complete", MessageBoxButtons.OK, MessageBoxIcon.Information)

            End If

        End If

    End Sub

    ''' <summary>
    ''' One handler serves several CSV variants. The variant is chosen by case-insensitive words in
    ''' the clicked item's text. For example, "Export Tyre Data" gives isTyre True and the other two
    ''' flags False. Text holding both "telemetry" and "supercars" sets both, since the checks are
    ''' independent.
    ''' </summary>
    Public Sub HandleContextMenuExportSessionImsa(sender As Object, e As System.EventArgs)

        Dim s = TryCast(sender, ToolStripMenuItem)

        Dim node = CType(CType(s.Owner, ContextMenuStrip).SourceControl, DevComponents.AdvTree.AdvTree).SelectedNode

        Dim item = myProject.OpenItem(node)

        Dim isTyre = s.Text.ToLower().Contains("tyre")

        Dim isGPS = s.Text.ToLower().Contains("telemetry")

        Dim isSuperCars = s.Text.ToLower().Contains("supercars")

        If TypeOf item Is SessionProjectItem Then

            Dim filePath As String = BeldeVel.Core.WinForms.Helpers.FileHelperFunctionsWinForms.GetSaveFilePath("Comma Separated Value File (*.csv)|*.csv", ".csv", "", True, CType(item, SessionProjectItem).SessionName & ".csv")

            If filePath <> "" Then
                Dim sessionID = CType(item, SessionProjectItem).SessionID

                Try
                    Dim exporter As New ImsaCsvExport()
                    ' The units flag is True only when the user's units scheme is Imperial; every
                    ' other scheme exports with False.
                    exporter.ProcessExport(GetDatabaseConnectionString(myProject.DatabaseEngine), sessionID, filePath, UserOptions.GetInstance().UnitsScheme = Enums.eUnitsScheme.Imperial, isTyre, isGPS, isSuperCars)

                Catch ex As Exception
                    logger.Error(ex, "{AF5BF3EE-1FDE-4E3E-825A-2D89B2DED5DF}", "Error exporting CSV file.")

                    MessageBox.Show("There was an error exporting the session.", "Error exporting session", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    Exit Sub
                End Try

                MessageBox.Show("The session has been successfully exported.", "Export complete", MessageBoxButtons.OK, MessageBoxIcon.Information)

            End If

        End If

    End Sub

    ''' <summary>
    ''' The sender is cast with CType rather than TryCast, so a sender that is not a
    ''' ToolStripMenuItem raises InvalidCastException here.
    ''' </summary>
    Public Sub HandleContextMenuExportSessionAlKamel(sender As Object, e As System.EventArgs)

        Dim node = CType(CType(CType(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, DevComponents.AdvTree.AdvTree).SelectedNode

        Dim item = myProject.OpenItem(node)

        If TypeOf item Is SessionProjectItem Then

            Dim filePath As String = BeldeVel.Core.WinForms.Helpers.FileHelperFunctionsWinForms.GetSaveFilePath("Comma Separated Value File (*.csv)|*.csv", ".csv", "", True, CType(item, SessionProjectItem).SessionName & ".csv")

            If filePath <> "" Then
                Dim sessionID = CType(item, SessionProjectItem).SessionID

                Try
                    Dim exporter = New AlKamelCsvExport()
                    ' Unlike the IMSA export, no variant flags are taken from the menu text; only
                    ' the imperial-units flag is passed.
                    exporter.ProcessExport(GetDatabaseConnectionString(myProject.DatabaseEngine), sessionID, filePath, UserOptions.GetInstance().UnitsScheme = Enums.eUnitsScheme.Imperial)

                Catch ex As Exception
                    logger.Error(ex, "{AF5BF3EE-1FDE-4E3E-825A-2D89B2DED5DF}", "Error exporting CSV file.")

                    MessageBox.Show("There was an error exporting the session.", "Error exporting session", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    Exit Sub
                End Try

                MessageBox.Show("The session has been successfully exported.", "Export complete", MessageBoxButtons.OK, MessageBoxIcon.Information)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Delegates to the scoreboard held by myDataDistribution; the dictionary is keyed by string
    ''' and holds Double driving times.
    ''' </summary>
    Public Function GetDriverDrivingTimes() As Dictionary(Of String, Double)

        Return myDataDistribution.DataScoreboard.GetDriverDrivingTimesForExport()

    End Function

    Public Sub HandleContextMenuExportSessionRawMessages(sender As Object, e As System.EventArgs)

        Dim s = TryCast(sender, ToolStripMenuItem)

        Dim node = CType(CType(s.Owner, ContextMenuStrip).SourceControl, DevComponents.AdvTree.AdvTree).SelectedNode

        Dim item = myProject.OpenItem(node)

        If TypeOf item Is SessionProjectItem Then

            Dim filePath As String = BeldeVel.Core.WinForms.Helpers.FileHelperFunctionsWinForms.GetSaveFilePath("Text File (*.txt)|*.txt", ".txt", "", True, CType(item, SessionProjectItem).SessionName & ".txt")

            If filePath <> "" Then
                Dim sessionID = CType(item, SessionProjectItem).SessionID

                Try
                    Dim exporter = New RawMessageExport()
                    ' False selects the plain-text output, in contrast to the True used when
                    ' writing a .hhreplay file.
                    exporter.ProcessExport(GetDatabaseConnectionString(myProject.DatabaseEngine), sessionID, CType(item, SessionProjectItem).SessionProtocolID, filePath, False)

                Catch ex As Exception
                    logger.Error(ex, "{DA96DD34-0E6B-4FC4-97D0-04494A201A27}", "Error exporting raw message text file.")

                    MessageBox.Show("There was an error exporting the session.", "Error exporting session", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    Exit Sub
                End Try

                MessageBox.Show("The session has been successfully exported.", "Export complete", MessageBoxButtons.OK, MessageBoxIcon.Information)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads the session's on-track loops from the database and puts them on the clipboard as one
    ''' comma-separated line. For example, loops 3, 7 and 12 become "3,7,12". An empty loop list
    ''' only shows an information message.
    ''' </summary>
    Public Sub HandleContextMenuCopyTrackLoops(sender As Object, e As System.EventArgs)

        Dim s = TryCast(sender, ToolStripMenuItem)

        Dim node = CType(CType(s.Owner, ContextMenuStrip).SourceControl, DevComponents.AdvTree.AdvTree).SelectedNode

        Dim item = myProject.OpenItem(node)

        If TypeOf item Is SessionProjectItem Then

            Dim sessionID = CType(item, SessionProjectItem).SessionID

            Dim sessionTrackInfo = SessionInformation.BuildTrackInfoFromDatabse(GetDatabaseConnectionString(myProject.DatabaseEngine), sessionID)

            Dim sessionTrackLoops = sessionTrackInfo.OnTrackLoops

            If sessionTrackLoops.Count > 0 Then

                Dim loopsAsString = String.Join(",", sessionTrackLoops.Select(Function(x) x.ToString))

                Try
                    ' Clipboard calls fail while another window holds the clipboard open. The
                    ' catch below then names that window using its title text.
                    Clipboard.Clear()
                    Clipboard.SetText(loopsAsString)

                    MessageBox.Show("The list of loops has been copied to the clipboard.", "List of loops copied", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    Dim sb As New System.Text.StringBuilder()
                    sb.AppendLine(ex.Message)
                    sb.AppendLine()
                    sb.AppendLine("The problem:")
                    ' Adds the title of the window that has the clipboard open, so the warning
                    ' shows which program is blocking the copy.
                    sb.AppendLine(GetOpenClipboardWindowText())
                    logger.Warn(ex, "{C0B7F0BB-7A93-4B33-B9F2-8988F8AC2F63}", "Failed to copy loops to clipboard.")
                    MessageBox.Show(sb.ToString(), "Clipboard unavailable", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try

            Else

                MessageBox.Show("There are no additional loops available for this session.", "No additional loops", MessageBoxButtons.OK, MessageBoxIcon.Information)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Uses the Win32 GetOpenClipboardWindow to get the handle of the window holding the clipboard,
    ''' then reads its title with GetWindowText. The builder's capacity of 501 leaves room beyond
    ''' the 500-character limit passed to the call.
    ''' </summary>
    Private Function GetOpenClipboardWindowText() As String

        'Get the handle of the window that has the clipboard open
        Dim ClipboardOwner As IntPtr
        ClipboardOwner = GetOpenClipboardWindow()

        'Get the text of that window
        Dim sb As New StringBuilder(501)
        GetWindowText(ClipboardOwner, sb, 500)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Deletes every selected tree node after one confirmation. Nodes with no project item are
    ''' removed from the tree only. A session is also removed from the session list, the database
    ''' and its replay file. A session still in use by a connection or replay is skipped with a
    ''' message, while the other selected nodes are still processed.
    ''' </summary>
    Public Sub HandleContextMenuDeleteDatabaseFromProject(sender As Object, e As System.EventArgs)

        ' Only an explicit No aborts; with YesNo buttons, any other result continues.
        If HandleShowMessageBoxToUser("Are you sure you want to delete the selected items?", "Are you sure you want to delete?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Exit Sub

        'Get all selected nodes in the tree
        Dim anodeCollection = CType(CType(CType(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, DevComponents.AdvTree.AdvTree).SelectedNodes

        ' Tree removal is deferred to the loop at the end, so the SelectedNodes collection is not
        ' changed by removals while it is being indexed.
        Dim listOfDeletedNodes As New List(Of DevComponents.AdvTree.Node)

        'Loop though each selected node
        For i = anodeCollection.Count - 1 To 0 Step -1

            'Get node and open item
            Dim aNode = anodeCollection(i)
            ' Nodes whose item is neither Nothing nor a SessionProjectItem are neither deleted nor
            ' added to the removal list.
            Dim anItem = myProject.OpenItem(aNode)

            'If there is no item (most likely e.g. championship has been deleted)
            If anItem Is Nothing Then

                'Add the node to the list of nodes to delete.
                listOfDeletedNodes.Add(aNode)

            Else

                'It is possible that the user chose unknown files in e.g. the championship data folder.
                'We can not delete perform any operations on these, as they could be anything.

                If TypeOf anItem Is SessionProjectItem Then

                    Dim spi = CType(anItem, SessionProjectItem)

                    'Check if session we are deleting is the one we currently have loaded, and the scoreboard, if we do - end the session
                    If myDataDistribution.SessionInfo.CurrentSessionID = CType(anItem, SessionProjectItem).SessionID Then

                        'Lets not allow the user to delete a session if they still have a connection or are currently replaying to it.
                        If myDataDistribution.IsNetworkConnected Or myDataDistribution.IsReplayRunning Then
                            ' Continue For skips only this node and leaves the others in the
                            ' selection to be processed.
                            MessageBox.Show("Cannot delete the session " & spi.Name & " as it is currently being used.")
                            Continue For
                        Else
                            ' Ending the session and resetting the scoreboard come before the
                            ' database delete, so the loaded data is cleared before the rows
                            ' behind it are removed.
                            myDataDistribution.SessionInfo.EndSession()
                            myDataDistribution.CarryOutResetPublic()
                        End If

                    End If

                    'Delete the session
                    myListOfSessionProjectItems.Remove(CType(anItem, SessionProjectItem))
                    myDataDistribution.DeleteSessionFromDatabase(CType(anItem, SessionProjectItem).SessionID)

                    'Delete the replay file
                    Try
                        ' Any exception is swallowed, so a replay file that is locked or otherwise
                        ' cannot be deleted does not stop the rest of the deletion.
                        IO.File.Delete(myProject.ProjectBaseDirectory & "\DatabaseData\" & spi.SessionID.ToString & ".hhreplay")
                    Catch ex As Exception

                    End Try

                    'Close the item
                    If Not anItem.InMemoryID = Guid.Empty Then
                        ' Only items with a non-empty InMemoryID are closed; False is passed as
                        ' the third argument.
                        myProject.CloseItem("Tree1", anItem.InMemoryID, False)
                    End If

                    'Add deleted node to the list
                    listOfDeletedNodes.Add(aNode)
                End If

            End If

        Next

        'Carry out the delete of the nodes
        For Each aNode As DevComponents.AdvTree.Node In listOfDeletedNodes
            ' Removes each collected node from the "Tree1" tree, which every item lookup in this
            ' class uses.
            myProject.DeleteItem("Tree1", aNode)
        Next

    End Sub

    ''' <summary>
    ''' Forwards to the project; with no project loaded it returns an empty string rather than
    ''' failing.
    ''' </summary>
    Public Function GetItemProjectPath(aTreeName As String, aFilePath As String) As String

        If myProject IsNot Nothing Then
            Return myProject.GetItemProjectPath(aTreeName, aFilePath)
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Resolves the item's path in "Tree1"; with no project loaded it returns "".
    ''' </summary>
    Public Function GetProjectItemFilePath(anItemID As Guid) As String

        If myProject IsNot Nothing Then
            Return myProject.Path(anItemID, "Tree1")
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing when no project is loaded, so callers must check the result.
    ''' </summary>
    Public Function GetTreeNodeUsingProjectPath(aProjectPathString As String, aName As String, anObjectType As Type) As DevComponents.AdvTree.Node

        If myProject IsNot Nothing Then
            Return myProject.GetTreeNodeUsingProjectPath(aProjectPathString, aName, anObjectType)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Asks about clearing the scoreboard only when it has data or a session is active; otherwise
    ''' it returns Accept without asking. Yes maps to Accept and No to Reject. Cancel, or closing
    ''' the dialog, maps to Cancel.
    ''' </summary>
    Private Function ShouldResetScoreboard() As FunctionReturn

        If myDataDistribution.ScoreboardHasData = True OrElse myDataDistribution.IsSessionActive = True Then

            Select Case MessageBox.Show("The scoreboard has data in it.  Would you like to clear it before connecting to the network?", "Clear Scoreboard?", MessageBoxButtons.YesNoCancel)
                Case DialogResult.Yes
                    Return FunctionReturn.Accept
                Case DialogResult.No
                    Return FunctionReturn.Reject
                Case Else
                    Return FunctionReturn.Cancel
            End Select

        Else

            Return FunctionReturn.Accept

        End If

    End Function

    ''' <summary>
    ''' Sets up and starts a new connection. It stops any running connection or replay if the user
    ''' agrees, and decides whether to reset the scoreboard. It then adds the browser controls
    ''' needed by HTML-scrape or Chrome CDP protocols before handing the socket information to
    ''' myDataDistribution.
    ''' </summary>
    Private Sub HandleCreateConnectionEvent(aConnectionSettings As List(Of WinFormsControls.KeyValuePair(Of String)), aProtocolID As Guid, anOptions As CommunicationInterfaceOptions)

        ' ConnectButtonEnabled is False while an earlier start is pending, so repeated requests
        ' are ignored until SetConnectButtonEnabled runs.
        If ConnectButtonEnabled = False Then Exit Sub

        ' Cleared first so an attempt that is abandoned or has no socket information leaves no
        ' options from an earlier connection; it is set again only once communication starts.
        myLastConnectionOption = Nothing

        'Check if already connected to the console, if we are, disconnect first...
        If IsNetworkConnected = True Or IsReplayRunning = True Then
            Select Case MessageBox.Show("You already have a connection running.  You must disconnect this, before a new connection can be made.  Would you like to disconnect?", "", MessageBoxButtons.YesNo)
                Case DialogResult.Yes
                    DisconnectFromNetwork()
                Case DialogResult.No
                    Exit Sub
            End Select
        End If

        Dim aResetScoreboardResult As Boolean

        ' Protocols or options that force a reset skip the question, so the user is never offered
        ' the choice of keeping data.
        If CommunicationInterfaceFactory.ShouldForceResetOnConnect(aProtocolID, anOptions) = True Then
            aResetScoreboardResult = True
        Else
            Select Case ShouldResetScoreboard()
                Case FunctionReturn.Accept
                    aResetScoreboardResult = True
                Case FunctionReturn.Reject
                    aResetScoreboardResult = False
                Case FunctionReturn.Cancel
                    ' Cancel exits before any browser control is added or communication started.
                    Exit Sub
            End Select
        End If

        If CommunicationInterfaceFactory.IsHTMLScrapeProtocol(aProtocolID) Then

            Dim doIFrameRead = CommunicationInterfaceFactory.HTMLScrapeProtocolRequiresIFrameRead(aProtocolID)

            ' Stays Nothing unless the protocol needs an iframe read and the options hold an
            ' "IFrameName" entry, because TryGetValue leaves it unchanged when the key is missing.
            Dim anIframeName As String = Nothing
            If doIFrameRead = True Then
                anOptions.AdditionalConnectionInformation.TryGetValue("IFrameName", anIframeName)
            End If

            'Add new control
            Dim aBrowserControl = New BrowserControl(aConnectionSettings.Find(Function(x) x.Key = "Website").Value, "HTML SCRAPING BROWSER", myDataDistribution.TandSMessageReceiver, CommunicationInterfaceFactory.HTMLScrapeProtocolRequiresRefresh(aProtocolID), doIFrameRead, anIframeName)
            ' Browser controls go into the first workbook, so myListOfWorkbooks must not be empty
            ' here.
            Me.AddControl(aBrowserControl, myListOfWorkbooks.Item(0))
            aBrowserControl.Name = "HTML SCRAPING BROWSER"

            HTMLScrapeBrowserControl = aBrowserControl

        End If

        If CommunicationInterfaceFactory.IsChromeCDPProtocol(aProtocolID) Then
            Dim baseURL As String = aConnectionSettings.Find(Function(x) x.Key = "URL").Value

            'We need to add the browser control for the CDP messages here.
            Dim cdpMessageParser = CommunicationInterfaceFactory.CreateCDPMessageParser(aProtocolID, anOptions)
            anOptions.CDPMessageParser = cdpMessageParser

            Dim username As String = Nothing
            Dim password As String = Nothing

            anOptions.AdditionalConnectionInformation.TryGetValue("Username", username)
            anOptions.AdditionalConnectionInformation.TryGetValue("Password", password)

            ' Page URLs are the "URL" setting plus a fixed suffix: a base of X gives X/Page1,
            ' X/Page3 and X/DriverPerformance. Each control is also given the string array passed
            ' as its last argument, or Nothing for Page1.
            Dim bcPage1 = New BrowserControl(String.Format("{0}/Page1", baseURL), cdpMessageParser, myDataDistribution.TandSMessageReceiver, username, password, Nothing)

            Me.AddControl(bcPage1, myListOfWorkbooks.Item(0))

            CDPBrowserControl.Add(bcPage1)

            Dim bcPage3 = New BrowserControl(String.Format("{0}/Page3", baseURL), cdpMessageParser, myDataDistribution.TandSMessageReceiver, username, password, {"page3Hub"})

            Me.AddControl(bcPage3, myListOfWorkbooks.Item(0))

            CDPBrowserControl.Add(bcPage3)

            Dim bcDriverPerformance = New BrowserControl(String.Format("{0}/DriverPerformance", baseURL), cdpMessageParser, myDataDistribution.TandSMessageReceiver, username, password, {"page5Hub", "trackStatusHub"})

            Me.AddControl(bcDriverPerformance, myListOfWorkbooks.Item(0))

            CDPBrowserControl.Add(bcDriverPerformance)

        End If

        ' When this returns Nothing, no communication starts and the connect button stays enabled.
        ' Browser controls added above remain in place.
        Dim socketConnectionInfo = GetListOfSocketConnectionInformation(aConnectionSettings, aProtocolID)

        If socketConnectionInfo IsNot Nothing Then

            ' Disabled before starting so a second request cannot begin while this one runs;
            ' StartCommunication receives SetConnectButtonEnabled as the callback that enables it
            ' again.
            ConnectButtonEnabled = False

            myDataDistribution.StartCommunication(socketConnectionInfo, aProtocolID, aResetScoreboardResult, anOptions, AddressOf SetConnectButtonEnabled)
            ' The null-conditional call advances the new-project wizard only when one exists.
            myNewProjectWizard?.AdvanceWizard(NewProjectWelcomeScreen.eWizardState.Import)

            myLastConnectionOption = anOptions

            Dim aMessage = GetConnectionOptionsMessage()

            If aMessage IsNot Nothing Then

                ' A connection-options message is queued for broadcast only when
                ' GetConnectionOptionsMessage returns something.
                myListOfMessagesForBroadcast.Add(aMessage)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Used as the completion callback for StartCommunication. When MainModule.UISyncContext is
    ''' set, the change is posted to it asynchronously instead of being made on the calling thread;
    ''' with no context, the property is set directly.
    ''' </summary>
    Private Sub SetConnectButtonEnabled()
        If MainModule.UISyncContext Is Nothing Then
            ConnectButtonEnabled = True
        Else
            MainModule.UISyncContext.Post(Sub(a) ConnectButtonEnabled = True, Nothing)
        End If
    End Sub

End Class
