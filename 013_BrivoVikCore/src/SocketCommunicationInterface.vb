' Ties a timing-message parser to one or more client sockets and turns the data they receive into
' timing messages for a message receiver's queue. The constructor builds one socket per connection
' entry, picks SSL, null trimming and text encoding from the parser type, and subscribes to socket
' events and to whichever optional parser events the parser supports. Received bytes reach the
' parser as bytes or as UTF-8 text, depending on its interface, and any messages it returns are
' queued. Reported status lists only sockets that are not connected, and a socket that has
' received data since its last status change counts as connected; two dictionaries of Stopwatch
' timestamps keyed by socket ID hold that state. A one-shot timer that re-arms itself every 2000
' ms re-queues the parser's initialization messages while the receiver's initialization flag is
' set, until EndConnection stops it.
Imports System.Collections.Concurrent
Imports System.Net.FtpClient
Imports System.Net.Sockets
Imports System.Threading
Imports BeldeVel.Core.NETStandard.Communication
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages

Public Class SocketCommunicationInterface
    Implements ICommunicationInterface

    ''' <summary>
    ''' Filled only in the constructor, in the order of the connection list; that order is the index
    ''' used by SendDataToServerEventArgs.SocketIndex and by the parser's per-connection SSL flags.
    ''' </summary>
    Private myClientSockets As New List(Of IClientSocket)
    ''' <summary>
    ''' Keyed by socket ID and written on every data callback; GetReportedSocketStatus compares it
    ''' with the status change timestamp for the same ID.
    ''' </summary>
    Private myLastDataReceivedTimestamps As New ConcurrentDictionary(Of String, Long)   'Stopsatch Timestamp value
    Private myLastStatusChangeTimestamps As New ConcurrentDictionary(Of String, Long)   ' Stopsatch Timestamp as at status change event - Needed to correctly set status based on when data was last received'
    Private myMessageParser As IBaseSocketTSMessageParser
    Private myMessageReceiver As ITandSMessageRecevier
    Private myProtocolName As String = ""

    ''' <summary>
    ''' As a field initializer the timer starts when the object is created, before StartInterface.
    ''' Each tick schedules the next one, so it keeps firing every 2000 ms until
    ''' myStopInitializationRequestTimer is set.
    ''' </summary>
    Private myInitializationRequestTimer As New Timer(AddressOf HandleInitializationRequestTimerTick, Nothing, 2000, Timeout.Infinite) '  - runs once after 2000ms
    ''' <summary>
    ''' Read at the start of each tick; once it is True the tick returns without re-arming, so the
    ''' timer stops firing.
    ''' </summary>
    Private myStopInitializationRequestTimer As Boolean = False

    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    Public ReadOnly Property MessageParser As IMessageParser Implements ICommunicationInterface.MessageParser
        Get
            Return myMessageParser
        End Get
    End Property


    Public Event ConnectionStatusChanged(sender As Object, e As CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged

    Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
        Get
            ' Built fresh on every read with an empty message; when every socket counts as
            ' connected it holds a single Connected item.
            Return BuildConnectionStatuses("")
        End Get
    End Property

    ''' <summary>
    ''' Only creates and wires the sockets; no connection is attempted until StartInterface calls
    ''' ConnectToSocket.
    ''' </summary>
    Public Sub New(aMessageReceiver As ITandSMessageRecevier, aMessageParser As IBaseSocketTSMessageParser, aListOfSocketConnectionInformation As List(Of SocketConnectionInformation), aUseSsl As Boolean, aProtocolName As String, aErrorRetryAttempts As Integer)
        myMessageParser = aMessageParser
        myMessageReceiver = aMessageReceiver
        myProtocolName = aProtocolName

        Dim classUsesSsl() As Boolean = Nothing
        ' These per-connection flags, when present, are matched by position to the entries of the
        ' connection list.
        If TypeOf myMessageParser Is IConfigurableSSLMessageParser Then classUsesSsl = CType(myMessageParser, IConfigurableSSLMessageParser).UseSsl
        ' Entries count as duplicates when their ToString values match, and duplicates throw
        ' before any socket is created.
        If aListOfSocketConnectionInformation.DistinctBy(Function(x) x.ToString).ToList.Count <> aListOfSocketConnectionInformation.Count Then
            Throw New InvalidOperationException("All client addresses must be unique")
        End If
        Dim count As Integer = 0
        For Each lSocketParams In aListOfSocketConnectionInformation
            Dim lClientSocket As IClientSocket

            Dim lTrimNulls As Boolean = False

            Dim lEncoding As System.Text.Encoding = System.Text.Encoding.UTF8

            ' Only the parser types in this list get lTrimNulls False; every other parser gets
            ' True.
            If TypeOf aMessageParser Is TSLProtocol OrElse ' LOOP, RMonitor, 3SRMonitor and RMonitor3s moved in here as these cleaned up strings to nothing
            TypeOf aMessageParser Is TimeServiceTeamStreamInterface OrElse
            TypeOf aMessageParser Is ImsaEnhancedRMonitorProtocol OrElse
            TypeOf aMessageParser Is CronococaEnhancedRMonitorProtocol OrElse
            TypeOf aMessageParser Is ImsaEnhancedRMonitorProtocol3sectors OrElse
            TypeOf aMessageParser Is RMonitorProtocol OrElse
            TypeOf aMessageParser Is NatSoftXmlMessageParser OrElse
            TypeOf aMessageParser Is AlKamelPremiumProtocol OrElse
            TypeOf aMessageParser Is MultiloopProtocol OrElse
            TypeOf aMessageParser Is GenericMultiloopProtocol Then lTrimNulls = False Else lTrimNulls = True ' Add any more message parsers here that do not want null trimming'
            ' UTF-8 applies unless one of these three parsers supplies its own encoding, or the
            ' parser reads bytes (no encoding: the socket hands on the bytes as received). The
            ' encoding and trimming are passed only to the plain ClientSocket, not to
            ' SslTcpClient.
            If TypeOf aMessageParser Is MultiloopProtocol Then
                lEncoding = MultiloopProtocol.MsgStringEncoding
            ElseIf TypeOf aMessageParser Is GenericMultiloopProtocol Then
                lEncoding = GenericMultiloopProtocol.MsgStringEncoding
            ElseIf TypeOf aMessageParser Is WigeProtocol Then
                lEncoding = WigeProtocol.MsgStringEncoding
            ElseIf TypeOf aMessageParser Is IByteArraySocketTSMessageParser Then
                lEncoding = Nothing
            End If

            '  check if this connection should use Ssl
            Dim lUseSsl As Boolean
            ' Example: with flags {False, True} and three connections, connection 0 gets False, 1
            ' gets True, and 2 falls through to False, because aUseSsl is only honoured for
            ' connection 0. With no flags and aUseSsl True, only the first connection uses SSL.
            ' Once a flag exists for connection 0, aUseSsl is ignored.
            If Not classUsesSsl Is Nothing AndAlso classUsesSsl.Length > count Then
                lUseSsl = classUsesSsl(count)
            ElseIf aUseSsl AndAlso count = 0 Then
                '  backwards compatibility - only connectiong 0 can use Ssl
                lUseSsl = True
            Else
                lUseSsl = False
            End If

            ' The receive timeout comes from the parser and is the same for every connection.
            lClientSocket = GetClientSocket(lSocketParams, myMessageParser.Timeout, aErrorRetryAttempts, lTrimNulls, lEncoding, lUseSsl)

            ' Every socket shares these three handlers, which tell sockets apart by the sender's
            ' ID.
            AddHandler lClientSocket.HandleDataReceived, AddressOf HandleSocketDataReceived
            AddHandler lClientSocket.ConnectionStatusChanged, AddressOf HandleSocketConnectionStatusChanged
            AddHandler lClientSocket.SocketConnectionCompleted, AddressOf HandleSocketConnectionCompleted
            Me.myClientSockets.Add(lClientSocket)
            count += 1
        Next
        ' ElseIf means a parser that implements both interfaces gets only the string send handler
        ' and the server-error handler; the byte-array send handler is not attached.
        If TypeOf myMessageParser Is ISocketTSMessageParser Then
            AddHandler CType(myMessageParser, ISocketTSMessageParser).ErrorReceivedFromTSServer, AddressOf HandleErrorReceivedFromTSServer
            AddHandler CType(myMessageParser, ISocketTSMessageParser).SendDataToServer, AddressOf HandleSendDataToServer
        ElseIf (TypeOf myMessageParser Is IByteArraySocketTSMessageParser) Then
            AddHandler CType(myMessageParser, IByteArraySocketTSMessageParser).SendDataToServer, AddressOf HandleByteArraySendDataToServer
        End If
        If TypeOf myMessageParser Is IRequestSendTimingDataMessageParser Then
            AddHandler CType(myMessageParser, IRequestSendTimingDataMessageParser).RequestSendTimingData, AddressOf HandleRequestSendTimingData
        End If
        If TypeOf myMessageParser Is ISocketServerTSMessageParser Then
            AddHandler CType(myMessageParser, ISocketServerTSMessageParser).SubmitBaseTimingMessage, AddressOf HandleSubmitBaseTimingMessage
        End If
        ' Initialization messages are queued once here; the timer repeats this later while the
        ' receiver's flag stays set.
        Dim lMessages() As BaseTimingMessage = myMessageParser.GetInitializationMessages
        If Not lMessages Is Nothing Then Me.myMessageReceiver.AddMessagesToQueue(lMessages.ToList)
    End Sub

    ''' <summary>
    ''' Returns a new socket on each call; nothing is shared between connections.
    ''' </summary>
    Private Function GetClientSocket(socketConnectionInfo As SocketConnectionInformation, timeout As Integer, errorRetryAttempts As Integer, trimNullCharacters As Boolean, encoding As System.Text.Encoding, useSsl As Boolean) As IClientSocket
        Dim lClientSocket As IClientSocket

        If useSsl Then
            lClientSocket = New SslTcpClient(socketConnectionInfo, timeout, errorRetryAttempts)
        Else
            lClientSocket = New ClientSocket(socketConnectionInfo, timeout, trimNullCharacters, encoding, errorRetryAttempts)
        End If

        Return lClientSocket

    End Function

    ''' <summary>
    ''' Example: a socket reports TimedOut, its last status change was stamped at 100 and data
    ''' arrived at 150, so it is reported Connected. If the change was stamped at 200, after that
    ''' data, TimedOut is reported.
    ''' </summary>
    Private Function GetReportedSocketStatus(aClientSocket As IClientSocket) As eSocketConnectionStatus
        Dim lClientSocketStatus = aClientSocket.ConnectionStatus

        If lClientSocketStatus = eSocketConnectionStatus.Connected Then
            Return lClientSocketStatus
        End If

        Dim lDataReceivedTimestamp As Long      'As per Stopwatch.GetTimestamp
        If Not myLastDataReceivedTimestamps.TryGetValue(aClientSocket.ID, lDataReceivedTimestamp) Then
            'If no data has ever been received yet then the ConnectionStatus will not have changed since
            Return lClientSocketStatus
        End If

        Dim lLastStatusChange As Long      'As per Stopwatch.GetTimestamp
        If (myLastStatusChangeTimestamps.TryGetValue(aClientSocket.ID, lLastStatusChange)) Then
            ' Equal timestamps fall through and are reported as Connected.
            If lLastStatusChange > lDataReceivedTimestamp Then
                'The last ConnectionStatusChanged event wasn't due to data being received
                Return lClientSocketStatus
            End If
        End If

        'If no status change event, or the last status change event was not due to data received, then return the data as Connected ?
        Return eSocketConnectionStatus.Connected

    End Function

    ''' <summary>
    ''' Example: three sockets, one Closed and two counting as connected, give a single item for the
    ''' closed socket's ID. If all three count as connected, the list holds one Connected item with
    ''' an empty ID.
    ''' </summary>
    Private Function BuildConnectionStatuses(aMessage As String) As List(Of CommunicationInterfaceConnectionStatusChangedItem)
        Dim lList As New List(Of CommunicationInterfaceConnectionStatusChangedItem)

        For Each lClientSocket In myClientSockets
            Dim lSocketStatus As eSocketConnectionStatus = GetReportedSocketStatus(lClientSocket)

            '  hide connections in 'CONNECTED' status
            If lSocketStatus = eSocketConnectionStatus.Connected Then Continue For

            lList.Add(New CommunicationInterfaceConnectionStatusChangedItem(GetCommunicationStatusFromSocketStatus(lSocketStatus),
                                                                            lClientSocket.ID,
                                                                            aMessage))
        Next

        If lList.Count = 0 Then
            ' The placeholder item has an empty connection ID and message and stands for the whole
            ' interface being connected.
            lList.Add(New CommunicationInterfaceConnectionStatusChangedItem(eCommunicationInterfaceStatus.Connected, "", ""))
        End If

        Return lList
    End Function

    Private Sub RaiseConnectionStatusChanged(aMessage As String, aTrigger As String)

        Dim lList As List(Of CommunicationInterfaceConnectionStatusChangedItem) = BuildConnectionStatuses(aMessage)

        ' Logs both the reported statuses and the raw socket statuses, so a data-received override
        ' shows up as a difference between them.
        logger.InfoExt("{2B8C5F31-9E47-4A60-B1D8-6F3A0C94E572}", $"{myProtocolName} connection status changed by {aTrigger} - reporting {String.Join(", ", lList.Select(Function(x) $"{x.ConnectionID}={x.ConnectionStatus}"))} for sockets {String.Join(", ", myClientSockets.Select(Function(x) $"{x.ID}={x.ConnectionStatus}"))}")

        RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(lList, myProtocolName))
    End Sub

    Private Sub HandleSocketConnectionStatusChanged(sender As Object, e As ConnectionStatusChangedEventArgs)
        Dim lClient As IClientSocket = TryCast(sender, IClientSocket)
        If lClient IsNot Nothing Then
            ' The stamp is taken before the event is raised, so the new status outranks any
            ' earlier data-received timestamp. A sender that is not an IClientSocket skips the
            ' stamp but still triggers the event.
            myLastStatusChangeTimestamps(lClient.ID) = Stopwatch.GetTimestamp
        End If

        ' The event carries the rebuilt list for all sockets, not just the one that changed.
        RaiseConnectionStatusChanged(e.Message, $"{e.HostName} moving to {e.ConnectionStatus}")
    End Sub

    Private Sub HandleErrorReceivedFromTSServer(sender As Object, e As ErrorReceivedFromTSServerEventArgs)
        ' The server's error is passed to every socket, whichever connection it came from.
        For Each lClientSocket In myClientSockets
            lClientSocket.HandleErrorFromServer(e.MessageFromServer)
        Next
    End Sub

    Public Sub EndConnection()
        ' The flag is set before the sockets are ended, so a tick that runs during shutdown
        ' returns without re-arming.
        myStopInitializationRequestTimer = True
        For Each lClientSocket In myClientSockets
            lClientSocket.EndConnection()
        Next
        ' The parser is told once, after every socket has been ended.
        myMessageParser.HandleSocketConnectionEnded()
    End Sub

    Private Sub HandleSocketDataReceived(sender As Object, streamData As System.ReadOnlyMemory(Of Byte))

        Dim lMessages() As BaseTimingMessage = Nothing

        Dim lClientSocket As IClientSocket = CType(sender, IClientSocket)

        Dim lRaiseConnectionChanged As Boolean

        'Deal with the case where the received data signifies the resumption of transmission
        lRaiseConnectionChanged = GetReportedSocketStatus(lClientSocket) <> eSocketConnectionStatus.Connected
        ' The status check must come before this stamp. With the stamp written first,
        ' GetReportedSocketStatus would already report Connected and the recovery would never be
        ' raised.
        myLastDataReceivedTimestamps(lClientSocket.ID) = Stopwatch.GetTimestamp

        If lRaiseConnectionChanged Then
            logger.WarnExt("{4D9E1C57-7A2D-4F0E-9B84-3C6A5E71D208}", $"Received data on {lClientSocket.ID} while its status was {lClientSocket.ConnectionStatus} - reporting it as connected again")
            RaiseConnectionStatusChanged("", $"data received on {lClientSocket.ID}")
        End If

        ' Byte-array parsers are checked first. String parsers always get a UTF-8 decode of the
        ' raw bytes, whatever encoding was given to the socket.
        If TypeOf myMessageParser Is IByteArraySocketTSMessageParser Then
            lMessages = CType(myMessageParser, IByteArraySocketTSMessageParser).ProcessSocketStream(streamData.ToArray(), lClientSocket.ID)
        ElseIf TypeOf myMessageParser Is ISocketTSMessageParser Then
            Dim lStreamString As String = System.Text.Encoding.UTF8.GetString(streamData.ToArray())
            lMessages = CType(myMessageParser, ISocketTSMessageParser).ProcessSocketStream(lStreamString, lClientSocket.ID)
        End If

        Dim lMessageList As BaseTimingMessage()
        lMessageList = lMessages
        ' A Nothing result from the parser queues nothing. A parser that implements neither
        ' interface also leaves lMessages as Nothing.
        If Not lMessageList Is Nothing Then Me.myMessageReceiver.AddMessagesToQueue(lMessageList.ToList)
    End Sub

    Private Sub HandleSocketConnectionCompleted(sender As Object, e As EventArgs)
        Dim lSocket As IClientSocket = CType(sender, IClientSocket)
        ' The parser is told the ID of each socket whose connection completed, so it can act per
        ' connection.
        Me.myMessageParser.HandleSocketConnectionMade(New HandleSocketConnectionMadeArgs(lSocket.ID))
    End Sub

    Private Sub HandleInitializationRequestTimerTick(state As Object)
        ' Returning before Change leaves the one-shot timer un-armed, which ends the repetition.
        If Me.myStopInitializationRequestTimer Then Return

        ' The receiver's flag decides whether initialization messages are needed; a Nothing or
        ' empty result queues nothing.
        If Me.myMessageReceiver.GetInitializationFlag Then
            Dim lMessages() As BaseTimingMessage = Me.myMessageParser.GetInitializationMessages
            If Not lMessages Is Nothing AndAlso lMessages.Count > 0 Then Me.myMessageReceiver.AddMessagesToQueue(lMessages.ToList)
        End If

        ' The timer is re-armed only after the work is done, so ticks cannot overlap even if
        ' queuing is slow.
        myInitializationRequestTimer.Change(2000, Timeout.Infinite) 'Re-run after 2000ms 
    End Sub

    ''' <summary>
    ''' Starts a connect on each socket in list order and returns True without waiting for any
    ''' connection to succeed.
    ''' </summary>
    Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface

        For Each lCS In Me.myClientSockets
            lCS.ConnectToSocket()
        Next
        Return True
    End Function

    Public Sub StopInterface() Implements ICommunicationInterface.StopInterface
        ' Stops the interface through the same path as EndConnection, which also halts the
        ' initialization timer.
        Me.EndConnection()
    End Sub

    ''' <summary>
    ''' Each socket status maps to the interface status of the same name; any other value is
    ''' reported as NotConnected.
    ''' </summary>
    Private Shared Function GetCommunicationStatusFromSocketStatus(aSocketStatus As eSocketConnectionStatus) As eCommunicationInterfaceStatus
        Select Case aSocketStatus
            Case eSocketConnectionStatus.Connected
                Return eCommunicationInterfaceStatus.Connected
            Case eSocketConnectionStatus.Connecting
                Return eCommunicationInterfaceStatus.Connecting
            Case eSocketConnectionStatus.Closed
                Return eCommunicationInterfaceStatus.Closed
            Case eSocketConnectionStatus.AwaitingConnection
                Return eCommunicationInterfaceStatus.AwaitingConnection
            Case eSocketConnectionStatus.WaitingForErrorRecovery
                Return eCommunicationInterfaceStatus.WaitingForErrorRecovery
            Case eSocketConnectionStatus.ReconnectionAttemptsExhausted
                Return eCommunicationInterfaceStatus.ReconnectionAttemptsExhausted
            Case eSocketConnectionStatus.NotConnected
                Return eCommunicationInterfaceStatus.NotConnected
            Case eSocketConnectionStatus.TimedOut
                Return eCommunicationInterfaceStatus.TimedOut
            Case eSocketConnectionStatus.ConnectionFailed
                Return eCommunicationInterfaceStatus.ConnectionFailed
            Case Else
                Return eCommunicationInterfaceStatus.NotConnected
        End Select

    End Function

    Private Sub HandleSendDataToServer(sender As Object, e As SendDataToServerEventArgs)
        Dim lPacketsToSend() As String = e.MessagesContent
        ' Each packet is encoded as UTF-8. A SocketIndex of -1 sends the packet to every socket,
        ' and a failure on one socket is logged at Debug without stopping the others. An index at
        ' or past the socket count sends nothing.
        For lNdx = 0 To lPacketsToSend.Length - 1

            If e.SocketIndex = -1 Then
                '  send this packet to all available sockets
                For Each lSocket In Me.myClientSockets
                    Try
                        Dim lSendContent As Byte() = System.Text.Encoding.UTF8.GetBytes(lPacketsToSend(lNdx))
                        Dim lSent As Integer = lSocket.SendData(lSendContent)
                        logger.Trace("{3A6EC819-4E7B-40DD-9E3B-2CA1540BE705}", "Sent " & lSent & " to socket " & lSocket.ID & " " & lPacketsToSend(lNdx))
                    Catch ex As Exception
                        logger.Debug(ex, "{1FD0269C-235B-4532-B11D-FE7FB46D6B77}", "Error sending data " & lPacketsToSend(lNdx) & " to socket " & lSocket.ID & " " & lPacketsToSend(lNdx))
                    End Try
                Next
            Else
                '  if send to the specified socket index
                If e.SocketIndex < Me.myClientSockets.Count Then
                    '  this verison is specific for the new Racepac interface and all other clientsockets.senddata ie it takes bytes.
                    Try
                        Dim lSendContent As Byte() = System.Text.Encoding.UTF8.GetBytes(lPacketsToSend(lNdx))
                        Dim lSent As Integer = Me.myClientSockets(e.SocketIndex).SendData(lSendContent)
                        logger.Trace("{894C54B0-85E7-49DC-9B91-E6CC452CC243}", "Sent " & lSent & " to socket " & Me.myClientSockets(e.SocketIndex).ID & " " & lPacketsToSend(lNdx))
                    Catch ex As Exception
                        logger.Debug(ex, "{6283720B-5121-48D0-84FF-E1C90FD64021}", "Error sending data " & lPacketsToSend(lNdx) & " to socket " & Me.myClientSockets(e.SocketIndex).ID & " " & lPacketsToSend(lNdx))
                    End Try
                End If
            End If
        Next
    End Sub

    Private Sub HandleByteArraySendDataToServer(sender As Object, e As SendByteArrayDataToServerEventArgs)
        ' Byte packets have no socket index: each one goes to every socket in turn, and failures
        ' are logged at Error while the loop continues.
        For Each lPacket In e.MessagesContent
            For Each lSocket In Me.myClientSockets
                Try
                    Dim lSent As Integer = lSocket.SendData(lPacket)
                    logger.Trace("{3A6EC819-4E7B-40DD-9E3B-2CA1540BE705}", "Sent " & lSent & " to socket " & lSocket.ID & " " & BitConverter.ToString(lPacket.ToArray))
                Catch ex As Exception
                    logger.Error(ex, "{1FD0269C-235B-4532-B11D-FE7FB46D6B77}", $"Error sending data to socket {BitConverter.ToString(lPacket.ToArray)} {lSocket.ID}")
                End Try
            Next
        Next
    End Sub

    Private Sub HandleRequestSendTimingData(sender As Object, e As RequestSendTimingDataEventArgs)
        ' Messages the parser asks to send are queued directly and never pass through a socket.
        Me.myMessageReceiver.AddMessagesToQueue(e.Messages)
    End Sub

    Private Sub HandleSubmitBaseTimingMessage(sender As Object, e As SubmitBaseTimingMessageEventArgs)
        ' Messages the parser submits are queued as they are, alongside those parsed from socket
        ' data.
        Me.myMessageReceiver.AddMessagesToQueue(e.TimingMessages)
    End Sub

End Class
