' Turns championship connection settings into endpoint lists for the active protocol, and runs
' replay, session recovery and manual session-state updates through the shared myDataDistribution
' object. Before a replay or a recovery starts, any running connection or replay is ended if the
' user agrees; otherwise nothing starts. The source (a database connection string or an exported
' .hhreplay text file), the protocol ID and the championship options are then passed to
' myDataDistribution. A text-file replay reads a protocol ID from the file's header line and, on a
' mismatch, lets the user pick a championship whose protocol is used instead. The remaining
' members keep the car tree grouped by the stored sort mode and close browser worksheets when
' communication drops.
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Communication
Imports BeldeVel.ProjectFramework
Imports BeldeVel.ProjectFramework.Definitions
Imports BeldeVel.ReportGeneration
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Helpers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.DAL
Imports BrivoVik.ProjectFramework
Imports BrivoVik.StrategySimulation
Imports BrivoVik.WinFormsControls
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Imports NLog
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Threading.Thread
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.IO
Imports BeldeVel.Core.NETStandard.Serialization
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms


Partial Public Class Main
    Implements IUIUpdateControl, INotifyPropertyChanged


#Region "Networking Function for Main Form"
    ''' <summary>
    ''' Builds one SocketConnectionInformation per protocol endpoint by looking up keyed settings.
    ''' It returns Nothing when the protocol is unknown or when any endpoint fails validation, after
    ''' showing an error dialog. It returns an empty list when the protocol's interface type matches
    ''' none of the branches.
    ''' </summary>
    Public Shared Function GetListOfSocketConnectionInformation(ByVal aConnectionSettings As List(Of KeyValuePair(Of String)), ByVal aProtocolID As Guid) As List(Of SocketConnectionInformation)
        'check to see which protocol is currently is active

        Dim aCommInterfaceDefinition As CommunicationInterfaceDefinition = CommunicationInterfaceFactory.GetProtocolDefinition(aProtocolID)

        ' An unregistered protocol ID gives no definition, so callers get Nothing rather than an
        ' empty list.
        If aCommInterfaceDefinition Is Nothing Then
            Return Nothing
        Else
            Dim aNetworkInfoList As List(Of SocketConnectionInformation) = New List(Of SocketConnectionInformation)

            ' The branches are tested in order and only the first match runs, so a parser type
            ' that implements several of these interfaces is handled by the earliest branch.
            If GetType(ISocketTSMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True _
                OrElse GetType(IByteArraySocketTSMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True _
                OrElse GetType(IKafkaMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True Then

                ' Each endpoint index i reads its own IP and port keys from
                ' SocketConnectionDefinitions(i). NumberOfEndPoints therefore must not exceed the
                ' number of socket definitions.
                For i As Integer = 0 To aCommInterfaceDefinition.NumberOfEndPoints - 1

                    Dim IPAddress As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).IPAddressKey)
                    Dim PortNumberString As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).PortKey)

                    ' A missing or blank port stops the whole build, not just this endpoint, so no
                    ' partial list is ever returned.
                    If PortNumberString.Value Is Nothing OrElse PortNumberString.Value = "" Then
                        MessageBox.Show("You must enter a valid port number for the select championship before connecting.", "Invalid port", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    Dim aPort As Integer
                    ' TryParse accepts only a plain integer: "8080" gives port 8080, while "80a"
                    ' shows the error and returns Nothing. The range is not checked here, so "0"
                    ' or "99999" passes.
                    If Integer.TryParse(PortNumberString.Value, aPort) = False Then
                        MessageBox.Show("The port number must be an integer, but you have entered: " & PortNumberString.Value, "Invalid port", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    ' The last argument is False for every endpoint built in this method.
                    aNetworkInfoList.Add(New SocketConnectionInformation(IPAddress.Value, aPort, False))
                Next
            ElseIf GetType(IHTMLScrapeTSMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True Then
                ' HTML scrape endpoints carry only a page address. The port is set to -1 because
                ' none is used, and no validation is done on the address.
                For i As Integer = 0 To aCommInterfaceDefinition.NumberOfEndPoints - 1
                    ' The championship editor keeps the page under "Website" ("Website 2", ... for later endpoints).
                    Dim IPAddress As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = "Website" & If(i > 0, " " & (i + 1).ToString, ""))
                    ' With i = 0 the key is "Website", with i = 1 it is "Website 2", and with i =
                    ' 2 it is "Website 3".
                    aNetworkInfoList.Add(New SocketConnectionInformation(IPAddress.Value, -1, False))
                Next
            ElseIf GetType(IWebSocketMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True Then
                For i As Integer = 0 To aCommInterfaceDefinition.NumberOfEndPoints - 1
                    Dim aUrl As Uri = Nothing
                    ' The championship editor keeps the address under "URL".
                    Dim IPAddress As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = "URL")
                    ' aUrl is used only for validation. The original string, not the parsed Uri,
                    ' is what gets stored.
                    If Uri.TryCreate(IPAddress.Value, UriKind.Absolute, aUrl) = False Then
                        MessageBox.Show("The URL must be a valid absolute URL", "Invalid URL", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    aNetworkInfoList.Add(New SocketConnectionInformation(IPAddress.Value, -1, False))
                Next
            ElseIf GetType(ISignalrMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True Then
                ' This branch validates and stores the same "URL" setting in the same way as the
                ' web-socket branch above.
                For i As Integer = 0 To aCommInterfaceDefinition.NumberOfEndPoints - 1
                    Dim aUrl As Uri = Nothing
                    ' The championship editor keeps the address under "URL".
                    Dim IPAddress As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = "URL")
                    If Uri.TryCreate(IPAddress.Value, UriKind.Absolute, aUrl) = False Then
                        MessageBox.Show("The URL must be a valid absolute URL", "Invalid URL", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    aNetworkInfoList.Add(New SocketConnectionInformation(IPAddress.Value, -1, False))
                Next
            ElseIf GetType(ISocketServerTSMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True Then
                ' A server-socket endpoint needs only a port to listen on. The address is stored
                ' as an empty string.
                For i As Integer = 0 To aCommInterfaceDefinition.NumberOfEndPoints - 1
                    Dim PortNumberString As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).PortKey)

                    If PortNumberString.Value Is Nothing OrElse PortNumberString.Value = "" Then
                        MessageBox.Show("You must enter a valid port number for the select championship before connecting.", "Invalid port", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    Dim aPort As Integer
                    If Integer.TryParse(PortNumberString.Value, aPort) = False Then
                        MessageBox.Show("The port number must be an integer, but you have entered: " & PortNumberString.Value, "Invalid port", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    aNetworkInfoList.Add(New SocketConnectionInformation("", aPort, False))
                Next
            ElseIf GetType(IMySQLTSMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True Then
                ' MySQL endpoints also carry user name and password settings, and they use the
                ' five-argument constructor. Only the port is validated.
                For i As Integer = 0 To aCommInterfaceDefinition.NumberOfEndPoints - 1
                    Dim IPAddress As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).IPAddressKey)
                    Dim PortNumberString As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).PortKey)
                    Dim UserName As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).UserNameKey)
                    Dim Password As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).PasswordKey)

                    If PortNumberString.Value Is Nothing OrElse PortNumberString.Value = "" Then
                        MessageBox.Show("You must enter a valid port number for the select championship before connecting.", "Invalid port", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    Dim aPort As Integer
                    If Integer.TryParse(PortNumberString.Value, aPort) = False Then
                        MessageBox.Show("The port number must be an integer, but you have entered: " & PortNumberString.Value, "Invalid port", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    aNetworkInfoList.Add(New SocketConnectionInformation(IPAddress.Value, aPort, UserName.Value, Password.Value, False))
                Next
            ElseIf GetType(IFtpTSMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True Then
                ' FTP endpoints add a client choice read from "FTP Client", "FTP Client 2" and so
                ' on, using the same numbering as the Website keys.
                For i As Integer = 0 To aCommInterfaceDefinition.NumberOfEndPoints - 1
                    Dim IPAddress As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).IPAddressKey)
                    Dim PortNumberString As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).PortKey)
                    Dim UserName As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).UserNameKey)
                    Dim Password As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).PasswordKey)
                    ' The grid's "FTP Client" row chooses the client ("FTP Directory" is an option, not a grid row).
                    Dim FtpClient As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = "FTP Client" & If(i > 0, " " & (i + 1).ToString, ""))

                    ' Port validation here is identical to the socket branch: a blank or
                    ' non-integer value aborts the whole list.
                    If PortNumberString.Value Is Nothing OrElse PortNumberString.Value = "" Then
                        MessageBox.Show("You must enter a valid port number for the select championship before connecting.", "Invalid port", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    Dim aPort As Integer
                    If Integer.TryParse(PortNumberString.Value, aPort) = False Then
                        MessageBox.Show("The port number must be an integer, but you have entered: " & PortNumberString.Value, "Invalid port", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    ' This uses the six-argument constructor, which takes the FTP client setting
                    ' after the False flag.
                    aNetworkInfoList.Add(New SocketConnectionInformation(IPAddress.Value, aPort, UserName.Value, Password.Value, False, FtpClient.Value))
                Next
            ElseIf GetType(IWebDAVTSMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True Then
                ' WebDAV endpoints take an address and credentials with no port (-1), and none of
                ' these values are validated.
                For i As Integer = 0 To aCommInterfaceDefinition.NumberOfEndPoints - 1
                    Dim IPAddress As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).IPAddressKey)
                    Dim UserName As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).UserNameKey)
                    Dim Password As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).PasswordKey)

                    aNetworkInfoList.Add(New SocketConnectionInformation(IPAddress.Value, -1, UserName.Value, Password.Value, False))
                Next
            ElseIf GetType(X2MessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True Then
                ' For host-only protocols an empty host aborts the build. The port is fixed at 1
                ' rather than read from settings.
                For i As Integer = 0 To aCommInterfaceDefinition.NumberOfEndPoints - 1
                    Dim HostName As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).IPAddressKey)
                    ' Only the empty string is rejected here. Whitespace such as " " passes this
                    ' check.
                    If HostName.Value = "" Then
                        MessageBox.Show("You must enter a host for the select championship before connecting.", "Invalid host", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    aNetworkInfoList.Add(New SocketConnectionInformation(HostName.Value, 1, False))
                Next
            ElseIf GetType(IndyCarRISMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) Then
                ' This branch applies the same host-only rule as the previous one: the host must
                ' be non-empty and the port is fixed at 1.
                For i As Integer = 0 To aCommInterfaceDefinition.NumberOfEndPoints - 1
                    Dim HostName As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).IPAddressKey)
                    If HostName.Value = "" Then
                        MessageBox.Show("You must enter a host for the select championship before connecting.", "Invalid host", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    aNetworkInfoList.Add(New SocketConnectionInformation(HostName.Value, 1, False))
                Next
            ElseIf GetType(IHttpEndPointMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True OrElse GetType(IPerugiaMessageParser).IsAssignableFrom(aCommInterfaceDefinition.InterfaceType) = True Then
                ' Either of the two interfaces checked on the previous line selects this branch,
                ' with the same host-only validation.
                For i As Integer = 0 To aCommInterfaceDefinition.NumberOfEndPoints - 1
                    Dim HostName As KeyValuePair(Of String) = aConnectionSettings.Find(Function(x) x.Key = aCommInterfaceDefinition.SocketConnectionDefinitions(i).IPAddressKey)
                    If HostName.Value = "" Then
                        MessageBox.Show("You must enter a host for the select championship before connecting.", "Invalid host", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    aNetworkInfoList.Add(New SocketConnectionInformation(HostName.Value, 1, False))
                Next
            End If

            ' Reached only when every endpoint passed validation, or when no branch matched and
            ' the list is still empty.
            Return aNetworkInfoList
        End If
    End Function

    ''' <summary>
    ''' Tears down the browser worksheets tied to communication. The HTML scrape browser is handled
    ''' first, then every CDP browser. A control is dropped from its field or list only when some
    ''' workbook actually closes its worksheet.
    ''' </summary>
    Private Sub HandleComunicationDisconnected()
        ' The scrape flag is cleared even if no workbook holds this control. In that case
        ' HTMLScrapeBrowserControl keeps its reference.
        If HTMLScrapeBrowserControl IsNot Nothing Then
            HTMLScrapeBrowserControl.IsScrapeBrowser = False

            For Each aWorkbook As Workbook In myListOfWorkbooks
                If aWorkbook.CloseWorksheetObject(HTMLScrapeBrowserControl) = True Then
                    HTMLScrapeBrowserControl = Nothing
                    ' Leaving the loop here still lets the CDP loop below run.
                    Exit For
                End If
            Next
        End If

        ' The loop runs over a ToList copy because CDPBrowserControl.Remove is called inside it.
        ' Removing from the list being enumerated would make the enumerator throw.
        For Each aBrowserControl As BrowserControl In CDPBrowserControl.ToList
            ' Each CDP browser loses its flag whether or not a workbook closes it. Controls that
            ' no workbook closes stay in the list.
            aBrowserControl.IsCDPBrowser = False

            For Each aWorkbook As Workbook In myListOfWorkbooks
                ' Exit For stops at the first workbook that closes the control, so only one
                ' removal happens per control.
                If aWorkbook.CloseWorksheetObject(aBrowserControl) = True Then
                    CDPBrowserControl.Remove(aBrowserControl)
                    Exit For
                End If
            Next
        Next
    End Sub
#End Region

#Region "Replay Events"
    ''' <summary>
    ''' Lets the user pick a session from the Sessions folder and replays it from the project
    ''' database. The replay uses the active championship's connection options.
    ''' </summary>
    Public Sub ReplayDatabase()
        ' TryCast yields Nothing when the chosen item is not a session or nothing was chosen, and
        ' then the method does nothing.
        Dim aSession As SessionProjectItem = TryCast(OpenItemFromTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "Sessions")), SessionProjectItem)
        If aSession IsNot Nothing Then

            ' For a Guid, Nothing is the empty Guid. A session without a recorded protocol cannot
            ' be decoded, so it is refused.
            If aSession.SessionProtocolID = Nothing Then
                MessageBox.Show("This session cannot be replayed.", "Cannot replay session", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                Return
            End If

            Dim ActiveChampionship As ChampionshipProjectItem = GetActiveChampionshipProjectItem()
            ' Without an active championship there are no connection options, and the replay is
            ' silently skipped.
            If ActiveChampionship IsNot Nothing Then
                StartReplayFromDatabase(aSession.Name, GetDatabaseConnectionString(myProject.DatabaseEngine), aSession.SessionID, aSession.SessionProtocolID, ActiveChampionship.AdditionalConnectionInformation, myProject.DatabaseEngine)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entry point for a database-backed replay. It is the only one of the three entry points that
    ''' forwards a session ID and a database engine.
    ''' </summary>
    Public Sub StartReplayFromDatabase(ByVal aReplayDatabaseName As String, ByVal aReplayDatabaseConnectionString As String, ByVal aSessionID As Guid, aProtocolID As Guid, anOptions As CommunicationInterfaceOptions, aDatabaseEngine As String)
        StartReplay(aReplayDatabaseName, aReplayDatabaseConnectionString, BrivoVik.Core.Globals.ReplayType.Database, aProtocolID, aSessionID, anOptions, aDatabaseEngine)
    End Sub

    ''' <summary>
    ''' Entry point for a replay of an exported database text file. The session ID is Guid.Empty and
    ''' the engine is an empty string.
    ''' </summary>
    Public Sub StartReplayFromDatabaseTextFile(aReplayName As String, ByVal aReplayFilePath As String, aProtocolID As Guid, anOptions As CommunicationInterfaceOptions)
        StartReplay(aReplayName, aReplayFilePath, BrivoVik.Core.Globals.ReplayType.DatabaseTextFile, aProtocolID, Nothing, anOptions, String.Empty)
    End Sub

    ''' <summary>
    ''' Entry point for a plain text-file replay. It has the same empty session ID and engine as the
    ''' database text-file variant.
    ''' </summary>
    Public Sub StartReplayFromTextFile(aReplayName As String, ByVal aReplayFilePath As String, aProtocolID As Guid, anOptions As CommunicationInterfaceOptions)
        StartReplay(aReplayName, aReplayFilePath, BrivoVik.Core.Globals.ReplayType.Textfile, aProtocolID, Nothing, anOptions, String.Empty)
    End Sub

    ''' <summary>
    ''' Shared replay starter. It ends any running connection with the user's consent, asks whether
    ''' to reset the scoreboard, and may swap the protocol to match the file. It then starts the
    ''' replay and queues the connection-options message for broadcast.
    ''' </summary>
    Private Sub StartReplay(aReplayName As String, aReplaySource As String, aReplayType As BrivoVik.Core.Globals.ReplayType, aProtocolID As Guid, aSessionID As Guid, anOptions As CommunicationInterfaceOptions, aDatabaseEngine As String)
        ' Or evaluates both properties. Either a live connection or a running replay blocks a new
        ' start unless the user agrees to disconnect.
        If IsNetworkConnected = True Or IsReplayRunning = True Then
            Dim aDialogResult As DialogResult = MessageBox.Show("You already have a connection running.  You must disconnect this, before a new connection can be made.  Would you like to disconnect?", "", MessageBoxButtons.YesNo)
            If aDialogResult = System.Windows.Forms.DialogResult.Yes Then
                DisconnectFromNetwork()
            Else
                Return
            End If
        End If

        Dim aShouldReset As Boolean = False
        ' ShouldResetScoreboard has three outcomes: Cancel aborts the replay, Yes resets, and
        ' anything else replays without resetting.
        Dim aShouldResetScoreboard = ShouldResetScoreboard()
        If aShouldResetScoreboard = BrivoVik.Core.Globals.FunctionReturn.Cancel Then
            Return
        ElseIf aShouldResetScoreboard = BrivoVik.Core.Globals.FunctionReturn.Yes Then
            aShouldReset = True
        Else
            aShouldReset = False
        End If

        Dim aProtocolIdFromFile As Guid

        ' The stored options are cleared first, so that if the user cancels the championship
        ' selector below, the previous connection's options are not left behind.
        myLastConnectionOption = Nothing

        ' Only database text-file replays are checked. AndAlso ensures the file is opened only for
        ' that type. A file without a readable header gives an empty string, which Guid.TryParse
        ' rejects, so no prompt appears.
        If aReplayType = BrivoVik.Core.Globals.ReplayType.DatabaseTextFile AndAlso Guid.TryParse(GetProtocolIDFromFile(aReplaySource), aProtocolIdFromFile) AndAlso aProtocolIdFromFile <> aProtocolID Then
            'lets see if a championshp exists with the same protocol as the file


            Dim aChampionship As ChampionshipProjectItem = GetActiveChampionship()

            'we need to load the children of the championship config folder so that we have a list of championships to search through
            myProject.OpenAllChildrenOfNode(myProject.GetFolderNodeById("Tree1", "ChampConfig"))
            ' The selector receives the file's protocol ID and a lookup by championship ID. It is
            ' used to pick a championship whose protocol matches the data.
            Dim aForm As New LocalReplaySelectorForm(aChampionship, aProtocolIdFromFile, AddressOf GetChampionshipById)

            If aForm.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                ' The chosen championship's protocol replaces the caller's. The caller's options
                ' in anOptions are still the ones passed on.
                aProtocolID = aForm.ActiveChampionship.ConnectionProtocolID
            Else
                Return
            End If

        End If

        ' Replay starts only after the protocol is settled. The options are recorded afterwards so
        ' GetConnectionOptionsMessage can read them.
        myDataDistribution.StartCommunicationForReplay(aReplayName, aReplaySource, aReplayType, aProtocolID, aShouldReset, aSessionID, anOptions, aDatabaseEngine)
        myLastConnectionOption = anOptions

        Dim aMessage = GetConnectionOptionsMessage()

        ' No message is queued when GetConnectionOptionsMessage returns Nothing.
        If aMessage IsNot Nothing Then
            myListOfMessagesForBroadcast.Add(aMessage)
        End If
    End Sub

    ''' <summary>
    ''' Reads only the first line of an exported replay file. It returns the protocol ID text from
    ''' the header when that line starts with "!!!". Otherwise it returns "", or Nothing when the
    ''' header deserializes to Nothing.
    ''' </summary>
    Private Function GetProtocolIDFromFile(aReplaySource As String) As String
        ' Errors opening the file are not caught here and reach the caller. Only decoding errors
        ' inside the Try are turned into "".
        Using aInputStream As New StreamReader(File.OpenRead(aReplaySource))
            Dim aFirstRow As String = aInputStream.ReadLine()
            'we need to check of this replay data has been exported as part of the brivovik database (new functionality in 8.25 onwards)

            If aFirstRow IsNot Nothing AndAlso aFirstRow.StartsWith("!!!") Then
                Try
                    ' Drops the first four characters before decoding. The rest of the line is a
                    ' Base64, gzip-compressed JSON payload.
                    Dim aSerializedObjectString As String = aFirstRow.Remove(0, 4)
                    Dim aJsonSerializerSettings As New JsonSerializerSettings
                    ' With TypeNameHandling set to None, type names embedded in the JSON are not
                    ' used to choose which .NET types to create.
                    aJsonSerializerSettings.TypeNameHandling = TypeNameHandling.None

                    ' The decoded object is turned back into text and deserialized a second time,
                    ' this time into RawMessageExportInfo.
                    Dim aHeader = JsonConvert.DeserializeObject(Of RawMessageExportInfo)(SerializationHelpers.DeSerializeFromBase64GzipJson(aSerializedObjectString, aJsonSerializerSettings).ToString())

                    Return aHeader?.SessionProtocolIDString
                Catch ex As Exception
                    ' Any decoding or format failure is treated the same as a missing header, so
                    ' StartReplay simply skips the protocol check.
                    Return ""
                End Try
            End If
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' Ends the current connection or replay and raises PropertyChanged for IsNetworkConnected, so
    ''' anything bound to that property refreshes.
    ''' </summary>
    Public Sub DisconnectFromNetwork()
        myDataDistribution.EndCommunication()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsNetworkConnected)))

    End Sub

    ''' <summary>
    ''' Ends communication like DisconnectFromNetwork but raises no PropertyChanged notification.
    ''' </summary>
    Public Sub StopReplay()
        myDataDistribution.EndCommunication()
    End Sub
#End Region

#Region "Database Recover Events"
    ''' <summary>
    ''' Creates a new SQLite database by copying the template file from the Data folder next to the
    ''' entry assembly, then returns its connection string. On failure it returns Nothing.
    ''' </summary>
    Private Function CreateNewDatabase(aFileName As String) As String
        Try
            ' File.Copy without the overwrite flag throws if aFileName already exists. That error
            ' is shown in the dialog below.
            System.IO.File.Copy(System.IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location), "Data\HHDatabase_v24.ixberen2"), aFileName)

            Return SQLiteDatabaseInterface.GetDatabaseConnectionStringFromFilePath(aFileName)
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace, "Error Creating New Database")
            Return Nothing
        End Try

    End Function

    Public Sub RecoverSession()
        ' Recovery without a network source passes an empty address, port 0 and
        ' myDataDistribution's own completion handler.
        RecoverSession("", 0, AddressOf myDataDistribution.DatabaseRecoverBackgroundWorkerFinished)
    End Sub

    Public Sub RecoverSession(anIPAddress As String, aPort As Integer, aFinishedDelegate As RunWorkerCompletedEventHandler)
        ' DirectCast assumes the chosen tree item is a session. Choosing nothing gives Nothing and
        ' skips recovery.
        Dim aSession As SessionProjectItem = DirectCast(OpenItemFromTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "Sessions")), SessionProjectItem)
        If aSession IsNot Nothing Then
            RecoverSession(aSession, anIPAddress, aPort, aFinishedDelegate)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds data for a session. A running connection or replay must be ended first. The session
    ''' is then activated in the tree, and recovery reads from its exported .hhreplay file if one
    ''' exists, otherwise from the project database.
    ''' </summary>
    Public Sub RecoverSession(aSession As SessionProjectItem, anIPAddress As String, aPort As Integer, aFinishedDelegate As RunWorkerCompletedEventHandler)
        If myDataDistribution.IsNetworkConnected = True Then
            ' Only Yes proceeds. No and Cancel both abandon the recovery.
            Dim aDialogResult As DialogResult = MessageBox.Show("You are currently connected to a network.  Would you like to disconnect and activate the selected session?", "BrivoVik", MessageBoxButtons.YesNoCancel)
            If aDialogResult = System.Windows.Forms.DialogResult.Yes Then
                myDataDistribution.EndCommunication()
                ' After ending communication, the reset clears state from the previous connection
                ' before the session is recovered.
                myDataDistribution.CarryOutResetPublic()
            Else
                Return
            End If
        End If

        If myDataDistribution.IsReplayRunning = True Then
            Dim aDialogResult As DialogResult = MessageBox.Show("You are currently replaying another session.  Would you like to disconnect and activate the selected session?", "BrivoVik", MessageBoxButtons.YesNoCancel)
            If aDialogResult = System.Windows.Forms.DialogResult.Yes Then
                myDataDistribution.EndCommunication()
                myDataDistribution.CarryOutResetPublic()
            Else
                Return
            End If
        End If

        ' The session is activated only if it has a node in the project tree. Recovery continues
        ' either way.
        Dim aNodeItem As Node = myProject.GetNodeItem(aSession.InMemoryID)
        If aNodeItem IsNot Nothing Then
            ActivateSessionNode(aNodeItem)
        End If

        Dim anOptions As CommunicationInterfaceOptions = Nothing
        Dim aChampionship As ChampionshipProjectItem = GetActiveChampionship()
        If aChampionship IsNot Nothing Then
            ' With no active championship, anOptions stays Nothing and recovery runs without extra
            ' connection information.
            anOptions = aChampionship.AdditionalConnectionInformation
        End If

        ' myProgressDialog is assigned before RecoverDatabase starts, so the field already refers
        ' to this dialog while recovery runs.
        myProgressDialog = New ProgressDialog(False, "Recovering Database")

        ' The export path is ProjectBaseDirectory\DatabaseData\<SessionID>.hhreplay, for example a
        ' session ID of 1a2b... gives DatabaseData\1a2b....hhreplay.
        Dim aReplayDatabasefilePath = myProject.ProjectBaseDirectory & "\" & "DatabaseData" & "\" & aSession.SessionID.ToString() & ".hhreplay"
        If System.IO.File.Exists(aReplayDatabasefilePath) Then
            myDataDistribution.RecoverDatabase(aReplayDatabasefilePath, BrivoVik.Core.Globals.ReplayType.DatabaseTextFile, aSession.SessionProtocolID, aSession.SessionID, aSession.SessionNameFromNetwork, anIPAddress, aPort, aFinishedDelegate, anOptions, myProject.DatabaseEngine, aSession.SessionIDFromNetwork)
        Else
            myDataDistribution.RecoverDatabase(GetDatabaseConnectionString(myProject.DatabaseEngine), BrivoVik.Core.Globals.ReplayType.Database, aSession.SessionProtocolID, aSession.SessionID, aSession.SessionNameFromNetwork, anIPAddress, aPort, aFinishedDelegate, anOptions, myProject.DatabaseEngine, aSession.SessionIDFromNetwork)
        End If

        myProgressDialog.StartPosition = FormStartPosition.CenterParent
        Using myDialog As ProgressDialog = myProgressDialog
            ' ShowDialog blocks here until the dialog closes. Using then disposes it, while
            ' myProgressDialog still refers to the disposed dialog.
            myDialog.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Lets the user pick a session and activates it. It returns True only if a session was chosen
    ''' and its tree node was found.
    ''' </summary>
    Public Function SelectActiveSession() As Boolean
        Dim aSession As SessionProjectItem = DirectCast(OpenItemFromTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "Sessions")), SessionProjectItem)
        If aSession IsNot Nothing Then
            Dim aNode = myProject.GetNodeItem(aSession)
            If aNode Is Nothing Then
                Return False
            End If
            ActivateSessionFromNode(aNode)
            Return True
        Else
            Return False
        End If
    End Function

#End Region

    ''' <summary>
    ''' Applies manual corrections from UpdateSessionStateForm. A lap and elapsed-time correction is
    ''' queued as a message, while a stint correction is applied directly.
    ''' </summary>
    Public Sub UpdateSessionState()
        Dim aUpdateSessionStateForm = New UpdateSessionStateForm
        If aUpdateSessionStateForm.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            If aUpdateSessionStateForm.LapNumberAndETEnabled Then
                ' The three -1 arguments mark values that this correction does not set. Only car
                ' number, laps completed and elapsed time at the last start/finish crossing are
                ' supplied.
                Dim aLapTimeResultsUpdateMessage As New GalveZa.Core.Definitions.Communication.Messages.LaptimeResultsUpdateMessage(aUpdateSessionStateForm.CarNumber, aUpdateSessionStateForm.NumberOfLapsCompleted, -1, -1, -1, aUpdateSessionStateForm.ElapsedTimeAtLastSFCrossing)
                ' The message goes through the receiver's queue, so it is processed in order with
                ' incoming timing messages rather than applied at once.
                myDataDistribution.TandSMessageReceiver.AddSingleMessageToQueue(aLapTimeResultsUpdateMessage)
            End If

            If aUpdateSessionStateForm.StintNumberEnabled Then
                ' The stint number and the lap the current stint started on are handed straight to
                ' myDataDistribution, bypassing the message queue.
                myDataDistribution.UpdateStintNumberForCar(aUpdateSessionStateForm.CarNumber, aUpdateSessionStateForm.CurrentStintNumber, aUpdateSessionStateForm.StartingLapNumberOfCurrentStint)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The sort mode is stored as an Integer in application settings and cast back to the enum on
    ''' read.
    ''' </summary>
    Public Property CarProjectItemSortMode As Globals.CarProjectItemSortMode
        Get
            Return CType(My.Settings.CarProjectItemSortMode, Globals.CarProjectItemSortMode)
        End Get
        Set(aValue As Globals.CarProjectItemSortMode)
            ' An unchanged value returns early, so OnSettingChanged fires only when the mode
            ' actually changes.
            If CarProjectItemSortMode = aValue Then
                Return
            End If
            My.Settings.CarProjectItemSortMode = CInt(aValue)
            OnSettingChanged(SettingNames.CarProjectItemSortMode)
        End Set
    End Property

    ''' <summary>
    ''' Regroups the car tree by the current sort mode. The existing filter is removed before the
    ''' new one is applied, so groupings do not stack.
    ''' </summary>
    Private Sub UpdateTreeFiltering()
        Select Case CarProjectItemSortMode
            Case Globals.CarProjectItemSortMode.Category
                RemoveCarProjectItemsFilter()
                FilterCarProjectItemsByCategory()
            Case Globals.CarProjectItemSortMode.TyreManufacturer
                RemoveCarProjectItemsFilter()
                FilterCarProjectItemsByTyreManufacturer()
            ' NoSort neither removes nor applies a filter, so any existing grouping stays in the
            ' tree.
            Case Globals.CarProjectItemSortMode.NoSort
                'Does nothing.
        End Select

    End Sub

    ''' <summary>
    ''' Moves a car's tree node under the title node of its new tyre manufacturer. This happens only
    ''' while cars are grouped by tyre manufacturer; in Category mode the change is ignored.
    ''' </summary>
    Private Sub HandleCarProjectItemTyreManufacturerChanged(sender As CarProjectItem, newTyreManufacturer As TyreManufacturerItem)
        Select Case CarProjectItemSortMode
            Case Globals.CarProjectItemSortMode.NoSort
                'do nothing
                Return
            Case Globals.CarProjectItemSortMode.TyreManufacturer

                ' Looks up the car's node by its in-memory ID and the CarConfig folder whose child
                ' title nodes hold the groups.
                Dim aCarProjectItemNode = myProject.GetNodeItem(sender.InMemoryID)
                Dim aCarConfigNode = myProject.GetFolderNodeById("Tree1", "CarConfig")

                'find the title node of the new tyre manufacturer in the tree
                For i = aCarConfigNode.Nodes.Count - 1 To 0 Step -1
                    ' Matches title nodes by comparing TitleItemName with the new manufacturer's
                    ' name. Nodes whose Tag is not a title item are skipped.
                    If TypeOf (aCarConfigNode.Nodes(i).Tag) Is ProjectTreeTitleItem AndAlso DirectCast(aCarConfigNode.Nodes(i).Tag, ProjectTreeTitleItem).TitleItemName = newTyreManufacturer.TyreManufacturerName Then
                        aCarConfigNode.Nodes(i).Nodes.Add(aCarProjectItemNode)
                        ' The group is re-sorted after each addition so the moved car takes its
                        ' sorted place rather than appearing at the end.
                        aCarConfigNode.Nodes(i).Nodes.Sort()
                    End If
                Next

        End Select
    End Sub

End Class
