' Connects to one WebSocket host with websocket-sharp. Each received frame is parsed by the
' IWebSocketMessageParser and the resulting messages are queued on the receiver. Data the parser
' raises through SendDataToServer is written to the current socket. A flag, set only when the
' socket opens, decides what a close or error means: after a successful open the socket is rebuilt
' and reconnected, while before it a DISCONNECTED status is reported.
Imports System.Data.Common
Imports BrivoVik.Core.Definitions.Communication
Imports WebSocketSharp

Public Class WebSocketSharpInterface
    Implements ICommunicationInterface

    Private myWebSocket As WebSocketSharp.WebSocket

    Private myHost As String
    Private myMessageParser As IWebSocketMessageParser
    Private myMessageReceiver As ITandSMessageRecevier
    ''' <summary>
    ''' This is True only between OnOpen and the next StartInterface or CloseWebsocket, and
    ''' HandleConnectionLost reads it to choose between reconnecting and reporting.
    ''' </summary>
    Private myIsInitializaed As Boolean = False

    Private myCommunicationInterfaceStatus As Definitions.Communication.eCommunicationInterfaceStatus = eCommunicationInterfaceStatus.DISCONNECTED

    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))

    Private ReadOnly Property MessageParser As Definitions.Communication.IMessageParser Implements ICommunicationInterface.MessageParser
        Get
            Return myMessageParser
        End Get
    End Property

    ''' <summary>
    ''' A new single-item list with the value 1 and empty text is built on every read, so callers
    ''' get a snapshot of the current status.
    ''' </summary>
    Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
        Get
            Return New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {New CommunicationInterfaceConnectionStatusChangedItem(myCommunicationInterfaceStatus, 1, "")}
        End Get
    End Property

    Public Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged

    Public Sub New(aMessageReceiver As ITandSMessageRecevier, aMessageParser As IWebSocketMessageParser, aHost As String)
        myMessageParser = aMessageParser
        myMessageReceiver = aMessageReceiver
        myHost = aHost
        ' Subscribed once for the instance's lifetime, unlike the socket handlers, which are
        ' re-attached on every start. Sending requires StartInterface to have created the socket.
        AddHandler myMessageParser.SendDataToServer, AddressOf HandleSendDataToServer
    End Sub

    Public Sub StopInterface() Implements ICommunicationInterface.StopInterface
        CloseWebsocket()
        myCommunicationInterfaceStatus = eCommunicationInterfaceStatus.DISCONNECTED
        RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {New CommunicationInterfaceConnectionStatusChangedItem(myCommunicationInterfaceStatus, 1, "")}, ""))
    End Sub


    Private Sub CloseWebsocket()
        myIsInitializaed = False
        If (myWebSocket IsNot Nothing) Then
            ' Handlers are removed before Close so that the close event of a deliberate shutdown
            ' does not reach HandleConnectionLost and start a reconnect.
            RemoveHandler myWebSocket.OnMessage, AddressOf HandleWebSocketMessageRecevied
            RemoveHandler myWebSocket.OnClose, AddressOf HandleWebSocketOnClose
            RemoveHandler myWebSocket.OnError, AddressOf HandleWebSocketOnError
            RemoveHandler myWebSocket.OnOpen, AddressOf HandleWebSocketOnOpen
            myWebSocket.Close()
            myWebSocket = Nothing
        End If
    End Sub

    Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface
        ' A fresh socket is created on each call. The return value is always True, and success or
        ' failure shows only through the OnOpen, OnError and OnClose handlers.
        myIsInitializaed = False
        myWebSocket = New WebSocketSharp.WebSocket(myHost)
        AddHandler myWebSocket.OnMessage, AddressOf HandleWebSocketMessageRecevied
        AddHandler myWebSocket.OnClose, AddressOf HandleWebSocketOnClose
        AddHandler myWebSocket.OnError, AddressOf HandleWebSocketOnError
        AddHandler myWebSocket.OnOpen, AddressOf HandleWebSocketOnOpen
        myWebSocket.Connect()
        Return True
    End Function

    Private Sub HandleWebSocketMessageRecevied(ByVal sender As Object, ByVal e As MessageEventArgs)
        Dim lTimingMessages = myMessageParser.ProcessWebSocketData(e.Data)
        ' The parser may return Nothing, in which case nothing is queued.
        If lTimingMessages IsNot Nothing Then
            myMessageReceiver.AddMessagesToQueue(lTimingMessages.ToList)
        End If
    End Sub

    Private Sub HandleWebSocketOnClose(ByVal sender As Object, ByVal e As CloseEventArgs)
        logger.InfoExt("{821349F5-5B33-4219-9EA7-DDA62FFE4142}", String.Format("Websocket Closed: {0} for reason {1} was clean: {2}", e.Code, e.Reason, e.WasClean))
        HandleConnectionLost()
    End Sub

    Private Sub HandleWebSocketOnError(ByVal sender As Object, ByVal e As ErrorEventArgs)
        logger.Error(e.Exception, "{084E0D36-F34A-441C-8963-D785286C1BBA}", "Websocket Error: " & e.Message)
        HandleConnectionLost()
    End Sub

    Private Sub HandleConnectionLost()
        ' Example: an open connection drops, so the socket is rebuilt to the same host. If that
        ' new connect fails before opening, the flag is False, and the next loss reports
        ' DISCONNECTED instead of retrying. On the reconnect path the status is left unchanged.
        If myIsInitializaed Then
            CloseWebsocket()
            StartInterface()
        Else
            CloseWebsocket()
            myCommunicationInterfaceStatus = eCommunicationInterfaceStatus.DISCONNECTED
            RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {New CommunicationInterfaceConnectionStatusChangedItem(myCommunicationInterfaceStatus, 1, "")}, ""))
        End If
    End Sub

    Private Sub HandleWebSocketOnOpen(ByVal sender As Object, ByVal e As EventArgs)
        ' The status becomes CONNECTED only here, and no ConnectionStatusChanged event is raised
        ' for it.
        myCommunicationInterfaceStatus = eCommunicationInterfaceStatus.CONNECTED
        myIsInitializaed = True
        myMessageParser.HandleSocketConnectionMade()
    End Sub

    Private Sub HandleSendDataToServer(sender As Object, e As SendDataToServerEventArgs)
        For Each lString In e.MessagesContent
            ' Each string is sent as its own frame, in order, over the socket created by
            ' StartInterface.
            myWebSocket.Send(lString)
        Next
    End Sub

End Class
