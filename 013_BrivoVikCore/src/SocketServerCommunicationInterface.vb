Imports System.Net.Sockets
Imports System.Threading
Imports BeldeVel.Core.NETStandard.Communication
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication

Public Class SocketServerCommunicationInterface
  Implements ICommunicationInterface

#Region "Private Class"

  Private Shared logger As ExtendedLogger = NLog.LogManager.GetLogger("SocketServerCommunicationInterface", GetType(ExtendedLogger))

#End Region


#Region "ICommunicationInterface Members"

  Private myMessageParser As Definitions.Communication.ISocketServerTSMessageParser
  Private myMessageReceiver As ITandSMessageRecevier
  Private mySocketConnectionInformation As SocketConnectionInformation
  Private myConnectionStatus As eCommunicationInterfaceStatus

  Private ReadOnly Property MessageParser As IMessageParser Implements ICommunicationInterface.MessageParser
    Get
      Return myMessageParser
    End Get
  End Property

  Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
    Get
      Dim returnList = New List(Of CommunicationInterfaceConnectionStatusChangedItem) 'we always only have 1 connection
      returnList.Add(New CommunicationInterfaceConnectionStatusChangedItem(myConnectionStatus, "", ""))
      Return returnList
    End Get
  End Property
  Public Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged
  Private Sub UpdateConnectionStatus(aStatus As eCommunicationInterfaceStatus)
    myConnectionStatus = aStatus
    Dim returnList = New List(Of CommunicationInterfaceConnectionStatusChangedItem) 'we always only have 1 connection
    returnList.Add(New CommunicationInterfaceConnectionStatusChangedItem(myConnectionStatus, "", ""))
    Dim se = New CommunicationInterfaceConnectionChangedEventArgs(returnList, "TimeServiceNL")
    RaiseEvent ConnectionStatusChanged(Me, se)
  End Sub

  ''' <summary>
  ''' Sets the status to Connecting before a client exists, binds on every local address at the
  ''' configured port, and builds the monitor around the shared _Connections list. _Monitor must be
  ''' assigned before ListenForClient, because DoAcceptClient reads it. The monitor task gets
  ''' _Monitor as its state so StopInterface can reach its Cancel flag through AsyncState. True is
  ''' returned whenever no exception escapes, for example when the listener fails to start.
  ''' </summary>
  Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface
    UpdateConnectionStatus(eCommunicationInterfaceStatus.Connecting)
    _Listener = New TcpListener(Net.IPAddress.Any, mySocketConnectionInformation.Port)
    _Listener.Start()
    _Monitor = New MonitorInfo(_Listener, _Connections)
    ListenForClient()
    'according to https://msdn.microsoft.com/en-us/library/hh156550(v=vs.110).aspx Long running is appropriate for connection checking
    _ConnectionMontior = Task.Factory.StartNew(Sub() DoMonitorConnections(),
                                               _Monitor,
                                               TaskCreationOptions.LongRunning)
    Return True
  End Function

  ''' <summary>
  ''' Cancel ends the monitor loop, which then closes and clears every tracked client. Stopping the
  ''' listener completes any pending accept, and DoAcceptClient then finds Cancel set and only logs.
  ''' </summary>
  Public Sub StopInterface() Implements ICommunicationInterface.StopInterface
    If _ConnectionMontior IsNot Nothing Then
      DirectCast(_ConnectionMontior.AsyncState, MonitorInfo).Cancel = True
    End If
    UpdateConnectionStatus(eCommunicationInterfaceStatus.Unknown)
    If _Listener IsNot Nothing Then
      _Listener.Stop()
    End If
  End Sub

  ''' <summary>
  ''' Each accept gets a fresh ConnectionInfo that is passed as the async state, so every client has
  ''' its own buffer, decoder and string queue. Exceptions from BeginAcceptTcpClient are swallowed,
  ''' for example once the listener has been stopped.
  ''' </summary>
  Private Sub ListenForClient()
    Dim info As New ConnectionInfo(_Listener, myMessageParser, myMessageReceiver)
    Try
      _Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, info)
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Runs on a thread-pool callback once a client connects, or once the listener stops.
  ''' </summary>
  Private Sub DoAcceptClient(ByVal result As IAsyncResult)
    logger.Debug("accepting client")
    Dim monitor As MonitorInfo = _Monitor
    If monitor.Listener IsNot Nothing AndAlso Not monitor.Cancel Then
      Dim info As ConnectionInfo = DirectCast(result.AsyncState, ConnectionInfo)
      SyncLock myLockObject
        ' The entry is kept even on failure so the monitor loop can prune it later.
        monitor.Connections.Add(info) 'do so even if failed
        If info.AcceptClient(result) Then
          ' The status goes to Connected on every accepted client, while ConnectionStatus still
          ' reports a single item.
          UpdateConnectionStatus(eCommunicationInterfaceStatus.Connected)
        Else
          logger.Error("{321BBB9C-873C-4894-A239-79ABFF36174C}", "Failed to accept client in TimeService protocol")
        End If
      End SyncLock
      ' The next accept is armed before this client's first read, so further clients can connect
      ' while this one is served.
      ListenForClient()
      info.AwaitData()
    Else
      logger.Error("{439B27B7-D889-4D1C-8523-8B9EE9F45C46}", "Failed to accept client in TimeService protocol " & (monitor.Listener Is Nothing) & " " & monitor.Cancel)
    End If
  End Sub

  ''' <summary>
  ''' Cancel is written by StopInterface and read by the monitor loop and the accept callback.
  ''' Connections is the same list instance as the outer _Connections, and both are guarded by
  ''' myLockObject.
  ''' </summary>
  Public Class MonitorInfo
    Public Property Cancel As Boolean = False
    Public ReadOnly Property Connections As List(Of ConnectionInfo)
    Public ReadOnly Property Listener As TcpListener
    Public Sub New(tcpListener As TcpListener, connectionInfoList As List(Of ConnectionInfo))
      _Listener = tcpListener
      _Connections = connectionInfoList
    End Sub
  End Class

  ''' <summary>
  ''' Polls about every millisecond on the long-running task. Connections whose TcpClient no longer
  ''' reports Connected are dropped. When the list becomes empty and no stop was requested, the
  ''' status falls back to Connecting.
  ''' </summary>
  Private Sub DoMonitorConnections()
    Dim monitor As MonitorInfo = _Monitor
    Dim toDelete As List(Of ConnectionInfo)
    Do 'loop until canceled
      ' Removals are collected first and applied afterwards, because the list cannot be changed
      ' while For Each is enumerating it.
      toDelete = New List(Of ConnectionInfo)
      SyncLock myLockObject
        For Each connection In monitor.Connections
          If connection.Client.Connected Then
            If connection.DataQueue.Count > 0 Then
            End If
          Else
            toDelete.Add(connection)
          End If
        Next
      End SyncLock
      SyncLock myLockObject
        If toDelete.Count > 0 Then
          Do Until toDelete.Count = 0
            monitor.Connections.Remove(toDelete(0))
            toDelete.RemoveAt(0)
          Loop
          If monitor.Connections.Count = 0 AndAlso Not monitor.Cancel Then
            UpdateConnectionStatus(eCommunicationInterfaceStatus.Connecting)
          End If
        End If
      End SyncLock
      Thread.Sleep(1)
    Loop While Not monitor.Cancel
    ' After cancellation, the remaining clients are closed under the same lock, so the accept
    ' callback cannot add to the list mid-cleanup.
    SyncLock myLockObject
      For Each connection In monitor.Connections
        connection.Client.Close()
      Next
      monitor.Connections.Clear()
    End SyncLock
  End Sub


  ''' <summary>
  ''' One instance per accepted client. Async read callbacks decode bytes into myQueueOfStrings, and
  ''' a separate task started in AcceptClient drains that queue, splits it into CRLF-terminated
  ''' messages and hands them to the parser. myQueueLock guards the hand-off between the two.
  ''' </summary>
  Public Class ConnectionInfo
    Const RECEIVE_BUFFER_LENGTH As Integer = 2048
    Public Property CurrentString As New System.Text.StringBuilder
    Public ReadOnly Property Listener As TcpListener
    Private myLockObject As New Object
    Private myQueueLock As New Object

    Private myQueueOfStrings As New Queue(Of String)
    Private myClosed As Boolean = False
    Private myDecoder As System.Text.Decoder = System.Text.Encoding.UTF8.GetDecoder()

    Private myTimeServiceProtocol As Definitions.Communication.ISocketServerTSMessageParser
    Private myMessageReceiver As ITandSMessageRecevier

    Public Sub New(tcpListener As TcpListener, aTimeServiceProtocol As Definitions.Communication.ISocketServerTSMessageParser,
                     aMessageReceiver As ITandSMessageRecevier)
      _Listener = tcpListener
      _DataQueue = New Queue(Of Byte)
      myTimeServiceProtocol = aTimeServiceProtocol
      myMessageReceiver = aMessageReceiver
    End Sub

    Public ReadOnly Property Client As TcpClient
    Public ReadOnly Property Stream As NetworkStream

    ''' <summary>
    ''' Runs until the connection is closed. A chunk without CRLF stays in CurrentString until later
    ''' chunks complete it. For example, chunks "AB" and "C\r\nD" yield the message "ABC", remove 5
    ''' characters, and leave "D" pending.
    ''' </summary>
    Private Sub RunStringProcessing()
      Do
        Try
          ' myClosed is sampled before draining, so strings queued just before the close are still
          ' processed once before the loop exits.
          Dim wasClosed As Boolean = myClosed
          Dim count As Integer = 0
          SyncLock myQueueLock
            count = myQueueOfStrings.Count
          End SyncLock
          Do While count > 0
            Dim currentText As String
            SyncLock myQueueLock
              CurrentString.Append(myQueueOfStrings.Dequeue())
            End SyncLock
            currentText = CurrentString.ToString()
            logger.Trace("{56AB8AE5-5CDD-440A-A2FE-FBDAA50D79A3}", "CurrentString: " & currentText)
            Do While currentText.Contains(vbCrLf)
              Dim messageEnd As Integer = currentText.IndexOf(vbCrLf)
              Dim nextMessage As String = currentText.Substring(0, messageEnd)
              logger.Trace("{10FA5654-F405-4A17-BD7A-849C83FB1ECA}", "Message received: " & nextMessage)
              ' Each complete line, without its CRLF, goes to the parser. Only non-Nothing results
              ' are forwarded to the receiver.
              Dim result = myTimeServiceProtocol.ProcessSocketServerStream(nextMessage, "")
              If result IsNot Nothing Then
                myMessageReceiver.AddMessagesToQueue(result.ToList())
              End If
              ' Removes the message together with its two-character terminator, so "ABC" removes 5
              ' characters.
              CurrentString.Remove(0, (nextMessage & vbCrLf).Length)
              currentText = CurrentString.ToString()
            Loop
            SyncLock myQueueLock
              count = myQueueOfStrings.Count
            End SyncLock
          Loop
          If wasClosed Then Exit Do
          ' Waits a second between polls of the queue, so a message can sit up to about one second
          ' before it is parsed.
          Thread.Sleep(1000)
        Catch ex As Exception
          ' Exceptions are logged and the loop continues rather than ending processing for this
          ' client.
          logger.Error(ex, "{AEDD0A47-FC88-49A6-8CAF-9E62EA98D36F}", "Error in RunStringProcessing")
        End Try
      Loop
    End Sub

    Public ReadOnly Property DataQueue As Queue(Of Byte)
    ''' <summary>
    ''' Must be called with the IAsyncResult from the listener's accept. The string-processing task
    ''' is started only when the client is connected, and only then is _Stream set for AwaitData.
    ''' </summary>
    Public Function AcceptClient(ByVal result As IAsyncResult) As Boolean
      _Client = _Listener.EndAcceptTcpClient(result)
      If _Client IsNot Nothing AndAlso _Client.Connected Then
        _Stream = _Client.GetStream()
        Task.Run(Sub() RunStringProcessing())
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Arms one read into _Buffer. DoReadData calls this again after each successful read, forming
    ''' the read chain. A failure to start the read marks the connection closed.
    ''' </summary>
    Public Sub AwaitData()
      Try
        _Stream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf DoReadData, Me)
      Catch ex As Exception
        myClosed = True
        If _Client IsNot Nothing Then _Client.Close()
      End Try
    End Sub

    Public ReadOnly Property LastReadLength As Integer


    ''' <summary>
    ''' A single 2048-byte receive buffer is reused by every read. DoReadData copies the bytes out
    ''' before arming the next read.
    ''' </summary>
    Private _Buffer(RECEIVE_BUFFER_LENGTH - 1) As Byte

    ''' <summary>
    ''' Returns False only when BeginWrite throws. When there is no stream, nothing is sent but True
    ''' is still returned.
    ''' </summary>
    Private Function SendData(aObject As String) As Boolean
      If _Stream IsNot Nothing Then
        Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(aObject)
        Try
          _Stream.BeginWrite(data, 0, data.Length, AddressOf DoWriteCallback, Me)
        Catch ex As Exception
          Return False
        End Try
      End If
      Return True
    End Function
    ''' <summary>
    ''' Me is passed as the state in AwaitData, so info is this same instance.
    ''' </summary>
    Private Sub DoReadData(ByVal result As IAsyncResult)
      logger.Trace("{B6410798-17AE-4C4E-B23F-B28AD4D0C652}", "Entering DoReadData")
      Dim info As ConnectionInfo = DirectCast(result.AsyncState, ConnectionInfo)
      Try
        If info.Stream IsNot Nothing AndAlso info.Stream.CanRead Then
          info._LastReadLength = info.Stream.EndRead(result)
          ' A zero-byte read means the peer closed the connection. Marking myClosed lets
          ' RunStringProcessing finish its last pass and exit.
          If info._LastReadLength = 0 Then
            info.myClosed = True
            info.Client.Close()
            Exit Sub
          End If
          Dim data(info._LastReadLength - 1) As Byte
          Array.Copy(info._Buffer, data, info._LastReadLength)

          ' GetMaxCharCount gives an upper bound on the characters the bytes can produce. The
          ' stateful UTF-8 decoder holds back a multi-byte character split across two reads until
          ' its remaining bytes arrive.
          Dim chars(System.Text.Encoding.UTF8.GetMaxCharCount(info._LastReadLength) - 1) As Char
          Dim charCount As Integer = info.myDecoder.GetChars(data, 0, data.Length, chars, 0)
          Dim stringData As String = New String(chars, 0, charCount)
          SyncLock myQueueLock
            logger.Trace("{738CD144-E169-459F-BDD9-66583C96C281}", "Queuing the string")
            myQueueOfStrings.Enqueue(stringData)
          End SyncLock
          ' Re-arms the next read only after this chunk is queued, so chunks are queued in arrival
          ' order.
          info.AwaitData()
        Else
          logger.Info("{5286246C-1CFC-4636-B22C-BE670587F71E}", "Disconnecting the client because we could not read the stream.")
          info.myClosed = True
          info.Client.Close()
        End If
      Catch ex As Exception
        ' A length of -1 marks a read that failed, as distinct from the 0 that marks a normal
        ' close.
        info._LastReadLength = -1
        info.myClosed = True
        info.Client.Close()
        logger.Error(ex, "{0F24E0F9-7B6C-4D3A-83BE-A7D83D2D807D}", "Error in DoReadData")
      End Try
    End Sub

    ''' <summary>
    ''' Writes synchronously and ASCII-encoded, unlike SendData's asynchronous UTF-8 write.
    ''' </summary>
    Private Sub SendMessage(message As String)
      If _Stream IsNot Nothing Then
        Dim myWriteBuffer As Byte() = System.Text.Encoding.ASCII.GetBytes(message)
        Stream.Write(myWriteBuffer, 0, myWriteBuffer.Length)
      End If
    End Sub

    Private Sub DoWriteCallback(ByVal aResult As IAsyncResult)
      Dim info As ConnectionInfo = DirectCast(aResult.AsyncState, ConnectionInfo)
    End Sub
  End Class

  Private myLockObject As New Object
  Private _Listener As TcpListener
  Private _Connections As New List(Of ConnectionInfo)
  Private _ConnectionMontior As Task
  Private _Monitor As MonitorInfo

#End Region

#Region "Create"

  ''' <summary>
  ''' Initialization messages from the parser go into the receiver's queue at construction, before
  ''' any client has connected.
  ''' </summary>
  Public Sub New(aMessageReceiver As ITandSMessageRecevier, aMessageParser As Definitions.Communication.ISocketServerTSMessageParser, aSocketConnectionInformation As SocketConnectionInformation)
    myMessageParser = aMessageParser
    myMessageReceiver = aMessageReceiver
    mySocketConnectionInformation = aSocketConnectionInformation
    Dim initializationMessages = myMessageParser.GetInitializationMessages()
    If initializationMessages IsNot Nothing Then
      myMessageReceiver.AddMessagesToQueue(initializationMessages.ToList())
    End If
  End Sub

#End Region

End Class
