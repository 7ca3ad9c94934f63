' Starts, stops and steers the communication interface that feeds DataDistribution, either from a
' live connection or from a replay of a database, an external text file or a database text file.
' StartCommunicationForReplay checks the replay source on the caller's thread and shuts down any
' running interface. It can reset the session, then starts a background thread that builds the
' replay interface through CommunicationInterfaceFactory and starts it. Both threads write the
' shared fields myCommProtocol, myCommThread, mySoftwareState, mySoftwareStatus and
' myConnectionInterfaceStatusString, and state changes are followed by UpdateSoftwareState so the
' UI can pick them up. Status events from the interface are turned into those same fields, and the
' pause, resume and seek calls act only when the current interface implements IReplayInterface.
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports BrivoVik.Core.Definitions.Communication
Imports BeldeVel.Core.Logging
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Serialization
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Scoreboard.Interfaces

Partial Public Class DataDistribution
    Implements Definitions.UIUpdate.Interfaces.IUIUpdateControl
#Region "Private Member Variables"

    'Database access
#End Region

    ''' <summary>
    ''' All checks run before EndCommunication is called. A replay that is rejected returns early
    ''' after showing a message box, and any connection that is already running stays untouched.
    ''' Only after the checks pass does the method tear down the old interface, optionally reset the
    ''' session, publish a "preparing" status and hand the work to a background thread.
    ''' </summary>
    Public Sub StartCommunicationForReplay(aReplayName As String, aReplaySource As String, aReplayType As Globals.ReplayType, aProtocolID As Guid, aResetScoreboard As Boolean, aSessionID As Guid, anOptions As CommunicationInterfaceOptions, aDatabaseEngine As String)

        ' Only the sqlite engine is checked here. A Database replay on any other engine skips both
        ' the protocol check and the open test and goes straight to the shared start-up steps
        ' below.
        If aReplayType = Globals.ReplayType.Database AndAlso aDatabaseEngine = "sqlite" Then
            If CommunicationInterfaceFactory.IsProtocolValidForDatabaseReplay(aProtocolID) = False Then
                logger.InfoExt("{37C92441-4510-4F5A-86C2-A8FBD3E4FDE1}", "Tried to run a replay with " + CommunicationInterfaceFactory.GetProtocolNameFromID(aProtocolID))
                MessageBox.Show("The selected championship cannot be used to run replays from the database at this time.  If believe this message is shown in error, please contact support@timing-vendor.example", "Cannot run replay", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            'Check that the database can be opened before continuing.
            Try
                ' The connection is opened and disposed at once, purely as a probe. Any exception
                ' becomes a message box and an early return, so no thread is started for a
                ' database that cannot be read.
                Using lConnection = New IxbeRenConnection(aReplaySource, aDatabaseEngine)
                    lConnection.Open()
                End Using
            Catch lException As Exception
                If aDatabaseEngine = "sqlite" Then
                    logger.WarnExt("{AC50C1B3-A53B-461D-86BC-979E049E48F0}", "Unable to load SQLite database for replay: " + lException.Message)
                    MessageBox.Show("Unable to load database for replay")
                    Return
                End If
            End Try
        ElseIf aReplayType = Globals.ReplayType.DatabaseTextfile Then
            Dim lStringProtocolID As String
            ' The protocol ID is read from the header line of the file. This can throw if the file
            ' cannot be opened, because the call is outside any Try. An empty string means the
            ' file had no header.
            lStringProtocolID = GetProtocolIDFromFile(aReplaySource)

            ' This check is made against the active championship's protocol (aProtocolID), not
            ' against the protocol recorded in the file.
            If CommunicationInterfaceFactory.IsProtocolValidForDatabaseReplay(aProtocolID) = False Then
                logger.InfoExt("{0923246B-743B-4CAD-BCD4-3CA1EDD91250}", "Tried to run a DB replay with " + CommunicationInterfaceFactory.GetProtocolNameFromID(aProtocolID))
                MessageBox.Show("The selected championship cannot be used to run replays from the database at this time.  If believe this message is shown in error, please contact support@timing-vendor.example", "Cannot run replay", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Dim lFileProtocolID As Guid
            ' If the header was missing, the empty string fails TryParse, so the mismatch check is
            ' skipped and the replay goes ahead with the active protocol.
            If Guid.TryParse(lStringProtocolID, lFileProtocolID) = True Then
                ' If the file was recorded with protocol A and the active championship uses
                ' protocol B, the message names A's protocol, so the user knows which championship
                ' to activate.
                If lFileProtocolID <> aProtocolID Then
                    Dim lProtocolName = CommunicationInterfaceFactory.GetProtocolDefinition(lFileProtocolID).Name

                    MessageBox.Show(
                        $"This replay cannot be played with the active championship. Please activate a championship that is using the ""{lProtocolName}"" protocol to play this replay:",
                        "Wrong Protocol",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
                    Return
                End If
            End If
        ElseIf aReplayType = Globals.ReplayType.Textfile Then
            ' Plain text-file replays use the external-file rule instead of the database rule.
            ' They get no header or protocol-match check.
            If CommunicationInterfaceFactory.IsProtocolValidForExternalFileReplay(aProtocolID) = False Then
                logger.InfoExt("{6C55ABB8-A3CA-47F1-9F71-7202F6A5D295}", "Tried to run a external replay with " + CommunicationInterfaceFactory.GetProtocolNameFromID(aProtocolID))
                MessageBox.Show("The selected championship cannot be used to run replays from external files at this time.  If believe this message is shown in error, please contact support@timing-vendor.example", "Cannot run replay", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
        End If

        'First, end the communication interface if it is open already.
        If myCommThread IsNot Nothing And myCommProtocol IsNot Nothing Then
            ' EndCommunication also drains the shared message queue, raises
            ' CommunicationDisconnected and briefly publishes a Disconnected status. That status
            ' is overwritten a few lines below.
            EndCommunication()
        End If

        ' The order matters. The reset clears the scoreboard, clients are told about the reset,
        ' and StartNewSession creates the session whose SessionInfo.CurrentSessionID is then used
        ' to refresh track info for every car. myRecoveryMode is passed through, so
        ' BlockDatabaseWriting affects the new session.
        If aResetScoreboard = True Then
            CarryOutReset()
            TryToSendSessionResetMessageToClients(anOptions)
            StartNewSession(aProtocolID, myEventID, myRecoveryMode)
            myDataScoreboard.UpdateTrackInfoForAllCars(SessionInfo.CurrentSessionID, Me.StatsSettingsContainer)
        End If

        myConnectionInterfaceStatusString = "Preparing to run replay from " + aReplayName + " with " + CommunicationInterfaceFactory.GetProtocolNameFromID(aProtocolID)
        ' The display name, not the source path, is stored. The pause, resume and status handlers
        ' use it in their status strings.
        myReplaySource = aReplayName
        mySoftwareState = Definitions.Enums.eSoftwareState.RunningReplay
        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.PreparingToRunReplay
        'Give the UI an update of the status
        UpdateSoftwareState()

        ' Everything the replay thread needs goes into one object, because Thread.Start passes a
        ' single Object argument. The thread method type-checks that argument before using it.
        Dim lNetworkConnectionInfo As New NetworkConnectionInformation_ForDatabaseReplay(aReplayName, aReplaySource, aProtocolID, aReplayType, aSessionID, anOptions, aDatabaseEngine)

        Me.myCommThread = New Threading.Thread(AddressOf StartCommunicationThread_ForDatabaseReplay)
        Me.myCommThread.Name = "Communication Thread"
        ' As a background thread it will not keep the process alive on exit.
        Me.myCommThread.IsBackground = True
        Me.myCommThread.Start(lNetworkConnectionInfo)
    End Sub

    ''' <summary>
    ''' A SessionResetUpdateMessage is broadcast only when a communication server exists and the
    ''' options contain a "read history" entry whose value parses as a Boolean True. For example,
    ''' "Read History" = "true" sends the message, while "yes" or a missing key sends nothing.
    ''' </summary>
    Private Sub TryToSendSessionResetMessageToClients(anOptions As CommunicationInterfaceOptions)
        If myCommunicationServer Is Nothing = False Then
            Dim lSendHistoryMsg As Boolean = False
            ' The key is matched ignoring case, and the first match wins. This lets "READ HISTORY"
            ' and "read history" both work.
            Dim lKey = anOptions.AdditionalConnectionInformation.Keys.FirstOrDefault(Function(k) String.Equals(k, "read history", StringComparison.OrdinalIgnoreCase))
            If lKey IsNot Nothing Then
                ' If TryParse fails, lSendHistoryMsg is set to False, so a value that cannot be
                ' read means the message is not sent.
                Boolean.TryParse(anOptions.AdditionalConnectionInformation(lKey), lSendHistoryMsg)
            End If

            If lSendHistoryMsg Then
                myCommunicationServer.HandleBaseTimingMessage(New SessionResetUpdateMessage(DateTime.Now))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the first line of the file is read. A header starts with "!!!" and carries an encoded
    ''' export description. The method returns its SessionProtocolIDString, or "" when the first
    ''' line is missing or has no marker. File.OpenRead throws if the file is missing or locked.
    ''' </summary>
    Private Function GetProtocolIDFromFile(aReplaySource As String) As String
        Using lStreamReader As New IO.StreamReader(IO.File.OpenRead(aReplaySource))
            Dim lLine1 = lStreamReader.ReadLine()
            If lLine1 IsNot Nothing AndAlso lLine1.StartsWith("!!!") Then
                ' This strips the first four characters: the three-character marker plus the
                ' single character after it. The rest is passed on as the encoded payload.
                Dim lLineWithoutComments = lLine1.Remove(0, 4)
                Dim lSettings As New Newtonsoft.Json.JsonSerializerSettings()
                ' TypeNameHandling None means any type names inside the JSON are ignored when it
                ' is deserialized.
                lSettings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.None
                ' Decoding happens in two stages. The helper decodes the base64 gzip JSON into an
                ' object, and that object's string form is deserialized again, this time as
                ' RawMessageExportInfo.
                Dim lExportInfo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of RawMessageExportInfo)(SerializationHelpers.DeSerializeFromBase64GzipJson(lLineWithoutComments, lSettings).ToString())
                Return lExportInfo.SessionProtocolIDString
            End If

            Return ""
        End Using
    End Function

    ''' <summary>
    ''' Should be run in it's own thread.. generally called from StartCommunication
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StartCommunicationThread(anObject As Object)
        ' Anything other than a NetworkConnectionInformationClass is ignored without error, and no
        ' completion callback runs in that case.
        If anObject IsNot Nothing = True Then
            If TypeOf anObject Is NetworkConnectionInformationClass Then
                Dim lNetworkConnectionInfo As NetworkConnectionInformationClass = DirectCast(anObject, NetworkConnectionInformationClass)
                Try
                    myCommId = lNetworkConnectionInfo.ProtocolID
                    myCommOptions = lNetworkConnectionInfo.CommunicationInterfaceOptions
                    ' The live-connection interface is built from the connection settings and
                    ' options. myCommId and myCommOptions are set first, so they hold the new
                    ' values even if creation returns Nothing.
                    myCommProtocol = CommunicationInterfaceFactory.GetCommunicationInterfaceForLiveConnection(myCommunicationSharedMem, myCommunicationSharedMem, lNetworkConnectionInfo.ConnectionSettings, lNetworkConnectionInfo.ProtocolID, lNetworkConnectionInfo.CommunicationInterfaceOptions)
                    If myCommProtocol Is Nothing Then
                        ' Exit Sub inside the Try still runs the Finally block, so the caller's
                        ' completion action fires even when no interface could be created.
                        Exit Sub
                    End If

                    ' The handler is attached before StartInterface so that status changes raised
                    ' during start-up reach HandleConnectionStatusChanged.
                    AddHandler myCommProtocol.ConnectionStatusChanged, AddressOf HandleConnectionStatusChanged
                    myCommProtocol.StartInterface()

                    'Create a fake event to force broadcast of connection status
                    Dim lFakeArgs = New CommunicationInterfaceConnectionChangedEventArgs(myCommProtocol.ConnectionStatus, CommunicationInterfaceFactory.GetProtocolNameFromID(lNetworkConnectionInfo.ProtocolID))
                    ' The synthetic event pushes the interface's current status through the normal
                    ' handler. The UI therefore gets a status even if StartInterface raised no
                    ' event.
                    HandleConnectionStatusChanged(myCommProtocol, lFakeArgs)
                Finally
                    ' The completion action runs on every path through the Try: success, a Nothing
                    ' interface or an exception. After it runs, any exception continues up the
                    ' thread.
                    lNetworkConnectionInfo.ConnectionCompletedAction.Invoke()
                End Try

            End If
        End If
    End Sub

    ''' <summary>
    ''' This is the replay counterpart of StartCommunicationThread. It picks a factory method by
    ''' replay type, hooks ReplayFinished and starts the interface. Success or failure is reported
    ''' through the status fields. No ConnectionStatusChanged handler is attached here.
    ''' </summary>
    Private Sub StartCommunicationThread_ForDatabaseReplay(anObject As Object)
        If anObject IsNot Nothing = True Then
            If TypeOf anObject Is NetworkConnectionInformation_ForDatabaseReplay Then
                Dim lNetworkConnectionInfo As NetworkConnectionInformation_ForDatabaseReplay = DirectCast(anObject, NetworkConnectionInformation_ForDatabaseReplay)
                myCommId = lNetworkConnectionInfo.ProtocolID
                myCommOptions = lNetworkConnectionInfo.CommunicationInterfaceOptions
                ' A replay type outside these three cases leaves myCommProtocol as it was before
                ' this thread ran.
                Select Case lNetworkConnectionInfo.ReplayType
                    Case Globals.ReplayType.Database
                        myCommProtocol = CommunicationInterfaceFactory.GetDatabaseReplayInterface(myCommunicationSharedMem, lNetworkConnectionInfo.DatabaseConnectionString, lNetworkConnectionInfo.ProtocolID, lNetworkConnectionInfo.SessionID, lNetworkConnectionInfo.CommunicationInterfaceOptions, lNetworkConnectionInfo.DatabaseEngine)

                    Case Globals.ReplayType.Textfile
                        myCommProtocol = CommunicationInterfaceFactory.GetExternalFileReplayInterface(myCommunicationSharedMem, lNetworkConnectionInfo.DatabaseConnectionString, lNetworkConnectionInfo.ProtocolID, lNetworkConnectionInfo.CommunicationInterfaceOptions)


                    Case Globals.ReplayType.DatabaseTextfile
                        myCommProtocol = CommunicationInterfaceFactory.GetDatabaseTextFileReplayInterface(myCommunicationSharedMem, lNetworkConnectionInfo.DatabaseConnectionString, lNetworkConnectionInfo.ProtocolID, lNetworkConnectionInfo.CommunicationInterfaceOptions)
                End Select
                If myCommProtocol IsNot Nothing Then
                    ' DirectCast throws InvalidCastException if the factory ever returns an
                    ' interface that does not implement IReplayInterface. That would happen before
                    ' StartInterface is called.
                    AddHandler DirectCast(myCommProtocol, IReplayInterface).ReplayFinished, AddressOf HandleReplayFinished

                    ' Whatever StartInterface returns, the state stays RunningReplay. Only the
                    ' status and message tell success (ConnectedAndRunning) apart from failure
                    ' (ReplayFailure).
                    If myCommProtocol.StartInterface() = True Then
                        myConnectionInterfaceStatusString = "Running replay from " + lNetworkConnectionInfo.DatabaseName
                        logger.InfoExt("{485DB7AC-1C18-48D1-AEDA-4665779CF6F3}", myConnectionInterfaceStatusString)
                        mySoftwareState = Definitions.Enums.eSoftwareState.RunningReplay
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectedAndRunning
                        'Give the UI an update of the status
                        UpdateSoftwareState()
                    Else
                        myConnectionInterfaceStatusString = "Failed to run replay from " + lNetworkConnectionInfo.DatabaseName
                        logger.InfoExt("{EA363093-950E-4286-A1E0-A5DFEC67DA94}", myConnectionInterfaceStatusString)
                        mySoftwareState = Definitions.Enums.eSoftwareState.RunningReplay
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ReplayFailure
                        'Give the UI an update of the status
                        UpdateSoftwareState()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' This runs when the replay interface raises ReplayFinished. It moves the state to
    ''' NotConnected and names the replay from the event arguments rather than from myReplaySource.
    ''' </summary>
    Private Sub HandleReplayFinished(ByVal sender As Object, e As ReplayFinishedEventArgs)
        myConnectionInterfaceStatusString = "Finished running replay from " + e.ReplayName
        mySoftwareState = Definitions.Enums.eSoftwareState.NotConnected
        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ReplayFinished
        'Give the UI an update of the status
        UpdateSoftwareState()
    End Sub

    ''' <summary>
    ''' Each interface status is turned into a software state, a software status and a status
    ''' string, and then logged and pushed to the UI. If Statuses is Nothing, nothing changes and
    ''' nothing is logged. An empty list skips both branches but still logs and refreshes the UI
    ''' with the unchanged fields.
    ''' </summary>
    Private Sub HandleConnectionStatusChanged(ByVal sender As Object, e As CommunicationInterfaceConnectionChangedEventArgs)
        If e.Statuses IsNot Nothing Then
            If e.Statuses.Count = 1 Then
                'Single connection state
                Dim lState = e.Statuses(0)
                ' A status value not listed here leaves all three fields as they were, but the log
                ' and UI update below still run.
                Select Case lState.ConnectionStatus
                    Case eCommunicationInterfaceStatus.Connected
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.Connected
                        ' With ConnectionID "Host1" and ProtocolName "P", the message reads
                        ' "Connected to Host1 with P protocol".
                        myConnectionInterfaceStatusString = "Connected to " & lState.ConnectionID & " with " + e.ProtocolName + " protocol"
                    Case eCommunicationInterfaceStatus.Connecting
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.AttemptingToConnect
                        myConnectionInterfaceStatusString = "Connecting to " & lState.ConnectionID & " with " + e.ProtocolName + " protocol"
                    Case eCommunicationInterfaceStatus.ConnectingFailed
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectionFailure
                        myConnectionInterfaceStatusString = "Failed to connect to " & lState.ConnectionID & " with " + e.ProtocolName + " protocol"
                    Case eCommunicationInterfaceStatus.ConnectionLost
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectionFailure
                        myConnectionInterfaceStatusString = "Lost connection to " & lState.ConnectionID & " with " + e.ProtocolName + " protocol"
                    Case eCommunicationInterfaceStatus.Disconnected
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.Disconnected
                        myConnectionInterfaceStatusString = "Disconnected from network."
                    Case eCommunicationInterfaceStatus.Paused
                        ' Paused, Running and ReplayFailed use myReplaySource, the display name
                        ' stored by StartCommunicationForReplay, rather than a connection ID.
                        mySoftwareState = Definitions.Enums.eSoftwareState.RunningReplay
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.PausedReplay
                        myConnectionInterfaceStatusString = "Paused replay from " + myReplaySource
                    Case eCommunicationInterfaceStatus.Running
                        mySoftwareState = Definitions.Enums.eSoftwareState.RunningReplay
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectedAndRunning
                        myConnectionInterfaceStatusString = "Running replay from " + myReplaySource
                    Case eCommunicationInterfaceStatus.ReplayFailed
                        mySoftwareState = Definitions.Enums.eSoftwareState.RunningReplay
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ReplayFailure
                        myConnectionInterfaceStatusString = "Failed to run replay from " + myReplaySource

                    Case eCommunicationInterfaceStatus.ConnectionTimedOut
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.AttemptingToReconnect
                        myConnectionInterfaceStatusString = "Connection timed out to " & lState.ConnectionID & " with " + e.ProtocolName + " protocol"
                    Case eCommunicationInterfaceStatus.ConnectionRetryFailed
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.AttemptingToReconnect
                        myConnectionInterfaceStatusString = "Connection retry failed, trying again: " & lState.ConnectionID & " with " + e.ProtocolName + " protocol"
                    Case eCommunicationInterfaceStatus.ErrorReceived
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectionFailure
                        myConnectionInterfaceStatusString = "Error from T&S Server: " & lState.Message
                    ' For a completed replay the interface supplies the whole status text in
                    ' Message.
                    Case eCommunicationInterfaceStatus.ReplayCompleted
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ReplayCompleted
                        myConnectionInterfaceStatusString = lState.Message
                    Case eCommunicationInterfaceStatus.FailedAfterRetry
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectionFailure
                        myConnectionInterfaceStatusString = "Error persists after trying to reconnect to T&S Server: " & lState.Message
                End Select
            ElseIf e.Statuses.Count > 1 Then
                'There's multiple sources for this protocol such as LiveAnalyzer.
                Dim lFirstStatus = e.Statuses(0)
                ' When there are several sources, only the first status drives the result, and the
                ' others are ignored. ReplayCompleted has no case in this list, so a first status
                ' of ReplayCompleted leaves the fields unchanged.
                Select Case lFirstStatus.ConnectionStatus
                    Case eCommunicationInterfaceStatus.Connected
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.Connected
                        myConnectionInterfaceStatusString = "Connected to " & lFirstStatus.ConnectionID & " with " + e.ProtocolName + " protocol"
                    Case eCommunicationInterfaceStatus.Connecting
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.AttemptingToConnect
                        myConnectionInterfaceStatusString = "Connecting to " & lFirstStatus.ConnectionID & " with " + e.ProtocolName + " protocol"
                    Case eCommunicationInterfaceStatus.ConnectingFailed
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectionFailure
                        myConnectionInterfaceStatusString = "Failed to connect to " & lFirstStatus.ConnectionID & " with " + e.ProtocolName + " protocol"
                    Case eCommunicationInterfaceStatus.ConnectionLost
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectionFailure
                        myConnectionInterfaceStatusString = "Lost connection to " & lFirstStatus.ConnectionID & " with " + e.ProtocolName + " protocol"
                    Case eCommunicationInterfaceStatus.Disconnected
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.Disconnected
                        myConnectionInterfaceStatusString = "Disconnected from network."
                    Case eCommunicationInterfaceStatus.Paused
                        mySoftwareState = Definitions.Enums.eSoftwareState.RunningReplay
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.PausedReplay
                        myConnectionInterfaceStatusString = "Paused replay from " + myReplaySource
                    Case eCommunicationInterfaceStatus.Running
                        mySoftwareState = Definitions.Enums.eSoftwareState.RunningReplay
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectedAndRunning
                        myConnectionInterfaceStatusString = "Running replay from " + myReplaySource
                    Case eCommunicationInterfaceStatus.ReplayFailed
                        mySoftwareState = Definitions.Enums.eSoftwareState.RunningReplay
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ReplayFailure
                        myConnectionInterfaceStatusString = "Failed to run replay from " + myReplaySource

                    Case eCommunicationInterfaceStatus.ConnectionTimedOut
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.AttemptingToReconnect
                        myConnectionInterfaceStatusString = "Connection timed out to " & lFirstStatus.ConnectionID & " with " + e.ProtocolName + " protocol"
                    Case eCommunicationInterfaceStatus.ConnectionRetryFailed
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.AttemptingToReconnect
                        myConnectionInterfaceStatusString = "Connection retry failed, trying again: " & lFirstStatus.ConnectionID & " with " + e.ProtocolName + " protocol"
                    Case eCommunicationInterfaceStatus.ErrorReceived
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectionFailure
                        myConnectionInterfaceStatusString = "Error from T&S Server: " & lFirstStatus.Message

                    Case eCommunicationInterfaceStatus.FailedAfterRetry
                        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
                        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectionFailure
                        myConnectionInterfaceStatusString = "Error persists after trying to reconnect to T&S Server: " & lFirstStatus.Message
                End Select
            End If


            ' Logging and the UI refresh run after either branch, using whatever values the fields
            ' now hold.
            logger.DebugExt("{CAF7CC28-4CF6-4414-86A1-24ECC01AECA9}", myConnectionInterfaceStatusString)
            UpdateSoftwareState()
        End If
    End Sub

    ''' <summary>
    ''' The interface is stopped and the thread reference dropped, and a Disconnected status is
    ''' published. Unlike EndCommunication, this does not detach the status handler, drain the
    ''' message queue or raise CommunicationDisconnected.
    ''' </summary>
    Public Sub DisconnectCommunication()
        If myCommProtocol IsNot Nothing Then
            myCommProtocol.StopInterface()
            myCommProtocol = Nothing
        End If

        If myCommThread IsNot Nothing = True Then
            If myCommThread.IsAlive = True Then
                Dim lThread As Threading.Thread = myCommThread
                ' The join runs on a thread-pool task and waits at most one second, so the caller
                ' is never blocked. The field is cleared straight away whether or not the old
                ' thread has ended.
                Task.Run(Sub()
                             lThread.Join(1000)
                         End Sub
                )
            End If
            myCommThread = Nothing
        End If
        myConnectionInterfaceStatusString = "Disconnected from network."
        logger.InfoExt("{B3C2B704-F382-4198-A619-F086854EB13A}", myConnectionInterfaceStatusString)
        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.Disconnected
        'Give the UI an update of the status
        UpdateSoftwareState()
    End Sub

    ''' <summary>
    ''' Raised at the end of EndCommunication, after the message queue has been drained.
    ''' </summary>
    Public Event CommunicationDisconnected()

    ''' <summary>
    ''' Call to disconnect
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EndCommunication()
        If myCommProtocol IsNot Nothing Then
            ' The handler is detached before StopInterface, so status events raised while stopping
            ' cannot overwrite the Disconnected status set below.
            RemoveHandler myCommProtocol.ConnectionStatusChanged, AddressOf HandleConnectionStatusChanged
            myCommProtocol.StopInterface()
            myCommProtocol = Nothing
        End If

        If myCommThread IsNot Nothing = True Then
            If myCommThread.IsAlive = True Then
                Dim lThread As Threading.Thread = myCommThread
                ' As in DisconnectCommunication, a bounded join of one second runs off the
                ' caller's thread, and the result is ignored.
                Task.Run(Sub()
                             lThread.Join(1000)
                         End Sub
                )
            End If
            myCommThread = Nothing
        End If
        myConnectionInterfaceStatusString = "Disconnected from network."
        logger.InfoExt("{FDE777D4-6B15-42FD-9459-F4FB4C463D88}", myConnectionInterfaceStatusString)
        mySoftwareState = Definitions.Enums.eSoftwareState.ConnectingToNetwork
        mySoftwareStatus = Definitions.Enums.eSoftwareStatus.Disconnected
        'Give the UI an update of the status
        UpdateSoftwareState()
        ' The messages returned from the queue are discarded.
        myCommunicationSharedMem.GetMessagesFromQueue() 'Clear the queue on a disconnect
        RaiseEvent CommunicationDisconnected()
    End Sub

    Public Sub ResumeReplay()
        ' Nothing happens unless the current interface implements IReplayInterface, so this has no
        ' effect on a live connection.
        If myCommProtocol IsNot Nothing AndAlso GetType(IReplayInterface).IsAssignableFrom(myCommProtocol.GetType) Then
            ' The status is set to running before the resume call is made, so the UI shows running
            ' even while the lock below is being waited on.
            myConnectionInterfaceStatusString = "Running replay from " + myReplaySource
            mySoftwareState = Definitions.Enums.eSoftwareState.RunningReplay
            mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectedAndRunning
            'Give the UI an update of the status
            UpdateSoftwareState()

            ' Pause, resume and advance all lock the interface object, which keeps their replay
            ' commands from running at the same time.
            SyncLock myCommProtocol
                DirectCast(myCommProtocol, IReplayInterface).ResumeReplay()
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' The status becomes running, and the replay seeks to a fixed session time of 10, whatever the
    ''' current position is.
    ''' </summary>
    Public Sub AdvanceReplayToPosition()
        If myCommProtocol IsNot Nothing AndAlso GetType(IReplayInterface).IsAssignableFrom(myCommProtocol.GetType) Then
            myConnectionInterfaceStatusString = "Running replay from " + myReplaySource
            mySoftwareState = Definitions.Enums.eSoftwareState.RunningReplay
            mySoftwareStatus = Definitions.Enums.eSoftwareStatus.ConnectedAndRunning
            'Give the UI an update of the status
            UpdateSoftwareState()

            SyncLock myCommProtocol
                DirectCast(myCommProtocol, IReplayInterface).SeekToSessionTime(10)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' This mirrors ResumeReplay. The paused status is published first, then PauseReplay is called
    ''' under the same lock on the interface.
    ''' </summary>
    Public Sub PauseReplay()
        If myCommProtocol IsNot Nothing AndAlso GetType(IReplayInterface).IsAssignableFrom(myCommProtocol.GetType) Then
            myConnectionInterfaceStatusString = "Paused replay from " + myReplaySource
            mySoftwareState = Definitions.Enums.eSoftwareState.RunningReplay
            mySoftwareStatus = Definitions.Enums.eSoftwareStatus.PausedReplay
            'Give the UI an update of the status
            UpdateSoftwareState()

            SyncLock myCommProtocol
                DirectCast(myCommProtocol, IReplayInterface).PauseReplay()
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' The return value is False when there is no replay interface. True means only that the seek
    ''' call was made; it does not mean the seek succeeded. No status fields change, and unlike the
    ''' other replay controls this takes no lock.
    ''' </summary>
    Public Function SeekSessionTime(sessionTime As Double) As Boolean
        If myCommProtocol Is Nothing OrElse GetType(IReplayInterface).IsAssignableFrom(myCommProtocol.GetType) = False Then
            Return False
        Else
            DirectCast(myCommProtocol, IReplayInterface).SeekToSessionTime(sessionTime)
            Return True
        End If
    End Function

    ''' <summary>
    ''' The speed is read from and written to the shared communication memory. Without that memory,
    ''' the getter reports 1 and the setter drops the value.
    ''' </summary>
    Public Property ReplaySpeed As Int32
        Get
            If myCommunicationSharedMem IsNot Nothing Then
                Return myCommunicationSharedMem.ReplaySpeed
            Else
                Return 1
            End If
        End Get
        Set(value As Int32)
            If myCommunicationSharedMem IsNot Nothing Then
                myCommunicationSharedMem.ReplaySpeed = value
            End If
        End Set
    End Property

#Region "Database Access"
    Public ReadOnly Property DatabaseSharedMem As DatabaseSharedMem
        Get
            Return myDatabaseSharedMem
        End Get
    End Property

    Public ReadOnly Property DBInterface As BaseDatabaseInterface
        Get
            Return myDatabaseInterface
        End Get
    End Property

    ''' <summary>
    ''' This is False both when no database interface exists and when its status is anything other
    ''' than Connected.
    ''' </summary>
    Public ReadOnly Property IsDatabaseConnected As Boolean
        Get
            If myDatabaseInterface IsNot Nothing Then
                Return myDatabaseInterface.DatabaseStatus = Globals.DatabaseConnectionStatus.Connected
            Else
                Return False
            End If
        End Get
    End Property

    Public Sub BlockDatabaseWriting()
        ' myRecoveryMode is passed to StartNewSession when a replay resets the scoreboard, so this
        ' flag carries into that session.
        myRecoveryMode = True
    End Sub

    Public Sub UnblockDatabaseWriting()
        myRecoveryMode = False
    End Sub

    Public Sub ConnectToExistingDatabase_SQLServer(aDatabaseName As String, aConnectionString As String)
        Throw New NotImplementedException("SQL Server Interface")
    End Sub


#End Region

End Class
