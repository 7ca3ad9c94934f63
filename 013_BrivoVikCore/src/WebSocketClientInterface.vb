' Bridges a Websocket.Client connection to the program's message parser, message receiver and
' connection-status listeners. The constructor hooks the parser's SendDataToServer event, so
' outgoing data goes through the socket. StartInterface creates that socket, so it must run before
' the parser sends anything. Incoming text frames are turned into messages by the parser and
' queued on the receiver. Reconnect and disconnect notifications update one shared status field
' and raise ConnectionStatusChanged, and StopInterface disposes the socket and reports the
' interface as not connected.
Imports System.Net.WebSockets
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports Websocket.Client
Public Class WebSocketClientInterface
    Implements BrivoVik.Core.Definitions.Communication.ICommunicationInterface


    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)


    Private myWebSocket As WebsocketClient

    Private myHost As String
    Private myMessageParser As IWebSocketMessageParser
    Private myMessageReceiver As ITandSMessageRecevier
    Private myIsInitializaed As Boolean = False


    ''' <summary>
    ''' Shared status read by ConnectionStatus; this class only ever sets it to NeverConnected or
    ''' Connected.
    ''' </summary>
    Private myCommunicationInterfaceStatus As eCommunicationInterfaceStatus = eCommunicationInterfaceStatus.NeverConnected

    Sub New(aMessageReceiver As ITandSMessageRecevier, aMessageParser As IWebSocketMessageParser, aHost As String)
        myMessageParser = aMessageParser
        myMessageReceiver = aMessageReceiver

        myHost = aHost

        AddHandler myMessageParser.SendDataToServer, AddressOf HandleSendDataToServer
    End Sub


    Private ReadOnly Property MessageParser As BrivoVik.Core.Definitions.Communication.IMessageParser Implements BrivoVik.Core.Definitions.Communication.ICommunicationInterface.MessageParser
        Get
            Return myMessageParser
        End Get
    End Property

    ''' <summary>
    ''' Builds a new single-item list on each read, using the same fixed arguments as every status
    ''' event raised here.
    ''' </summary>
    Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
        Get

            Return New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {
                New CommunicationInterfaceConnectionStatusChangedItem(myCommunicationInterfaceStatus, CStr(1), "")
            }

        End Get
    End Property



    Public Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged


    ''' <summary>
    ''' Disposes the socket first, then reports NeverConnected itself rather than relying on a
    ''' disconnection notification from the disposed client.
    ''' </summary>
    Public Sub StopInterface() Implements ICommunicationInterface.StopInterface

        CloseWebsocket()

        myCommunicationInterfaceStatus = eCommunicationInterfaceStatus.NeverConnected
        RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {
                New CommunicationInterfaceConnectionStatusChangedItem(myCommunicationInterfaceStatus, CStr(1), "")
        }, ""))

    End Sub

    ''' <summary>
    ''' Clearing the field makes repeated calls harmless and lets StartInterface create a fresh
    ''' client.
    ''' </summary>
    Private Sub CloseWebsocket()

        If Not myWebSocket Is Nothing Then
            myWebSocket.Dispose()
            myWebSocket = Nothing
        End If

    End Sub

    Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface

        myIsInitializaed = False

        myWebSocket = New WebsocketClient(New Uri(myHost))

        ' In Websocket.Client this is the time without any received message after which the client
        ' forces a reconnect.
        myWebSocket.ReconnectTimeout = TimeSpan.FromSeconds(30)
        ' In Websocket.Client this fires for the initial connection as well as later reconnects.
        ' So after every successful connect, the status event is raised and then the parser's
        ' HandleSocketConnectionMade runs.
        myWebSocket.ReconnectionHappened.Subscribe(Sub(x)
                                                       logger.InfoExt("{4B8FE134-2954-45A5-B586-A41FA4509C0B}", $"Websocket reconnected {x.Type}")
                                                       myCommunicationInterfaceStatus = eCommunicationInterfaceStatus.Connected
                                                       RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {
                                                                                                                                                                      New CommunicationInterfaceConnectionStatusChangedItem(myCommunicationInterfaceStatus, CStr(1), "")
                                                                                                                                                                  }, ""))
                                                       myMessageParser.HandleSocketConnectionMade()
                                                   End Sub)

        myWebSocket.MessageReceived.Subscribe(Sub(x)
                                                  ' Each text frame goes to the parser, and the
                                                  ' messages it returns are queued on the receiver as
                                                  ' one batch.
                                                  Dim messages() = myMessageParser.ProcessWebSocketData(x.Text)
                                                  If Not messages Is Nothing Then
                                                      myMessageReceiver.AddMessagesToQueue(messages.ToList())
                                                  End If
                                              End Sub)

        myWebSocket.DisconnectionHappened.Subscribe(Sub(x)
                                                        logger.InfoExt("{02FA98E5-39EE-4E52-99EA-E7278D4D25E5}", $"Websocket disconnected {x.Type}")
                                                        myCommunicationInterfaceStatus = eCommunicationInterfaceStatus.NeverConnected
                                                        RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {
                                                                                                                                                                      New CommunicationInterfaceConnectionStatusChangedItem(myCommunicationInterfaceStatus, CStr(1), "")
                                                                                                                                                                  }, ""))
                                                    End Sub)

        ' Start is not awaited, so True is returned before the connection exists; the outcome
        ' arrives later through the subscriptions above.
        myWebSocket.Start()

        Return True

    End Function

    ''' <summary>
    ''' Sends each entry of MessagesContent in list order. It depends on StartInterface having
    ''' created myWebSocket, because a Nothing socket here throws.
    ''' </summary>
    Private Sub HandleSendDataToServer(sender As Object, e As SendDataToServerEventArgs)

        For Each message In e.MessagesContent
            myWebSocket.Send(message)
        Next

    End Sub


End Class
