' Collects raw text from one client connection, groups it into messages with a StringReceiveBuffer
' built on an "<EOM>" marker, and handles them in batches on a timer that fires once and re-arms
' itself every two seconds. AddIncomingMessage and the timer callback share the pending list under
' its own lock. The callback takes and clears that list, then parses each entry as JSON. An
' authentication message records the client version and initialization mode and sends
' initialization messages back through the server socket. Close stops the re-arming and disposes
' the timer under the same lock the callback uses to re-arm it.
Imports System.Threading
Imports BeldeVel.Core.NETStandard.Communication
Imports BeldeVel.Core.NETStandard.Logging
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class CommunicationServerClient
  Private Shared _logger As ExtendedLogger = NLog.LogManager.LogFactory.GetCurrentClassLogger(Of ExtendedLogger)
  
  Public Property ClientId As Guid
  
  Private myContinueTimer As Boolean = True
  Private ReadOnly myTimerLock As New Object
  ''' <summary>
  ''' Built with only a callback, the timer has an infinite due time and does not fire until the
  ''' constructor calls Change.
  ''' </summary>
  Private myProcessingTimer As Threading.Timer = New Threading.Timer(AddressOf HandleProcessingTimerTick)
  Private myIncomingMessages As List(Of String) = New List(Of String)
  Private myStringReceiveBuffer As StringReceiveBuffer = New StringReceiveBuffer("<EOM>")
  Private myCommunicationServer As CommunicationServer
  Private myGetAllMessages As Func(Of Integer, IEnumerable(Of String))
  Private myServerSocket As ServerSocket
  Public Shared SharedSerializeSettings As JsonSerializerSettings
  Private myClientVersion As Integer = 1
  Public ReadOnly Property ClientVersion As Integer
    Get
      Return myClientVersion
    End Get
  End Property
  
  Public Property BrivoVikInitializationMode As eBrivoVikInitializationMode? = Nothing
  
  ''' <summary>
  ''' Runs once before the class is first used, so SharedSerializeSettings already has
  ''' TypeNameHandling.Auto when any instance exists.
  ''' </summary>
  Shared Sub New()
    SharedSerializeSettings = New JsonSerializerSettings()
    SharedSerializeSettings.TypeNameHandling = TypeNameHandling.Auto
  End Sub
  
  Public Sub New(aServerSocket As ServerSocket,
                 aClientId As Guid,
                 aCommunicationServer As CommunicationServer,
                 aGetAllMessages As Func(Of Integer, IEnumerable(Of String)))
    ClientId = aClientId
    myServerSocket = aServerSocket
    myCommunicationServer = aCommunicationServer
    myGetAllMessages = aGetAllMessages
    ' A 2000 ms due time with period -1 fires the callback once; each tick re-arms the timer
    ' itself, so two ticks never run at the same time.
    myProcessingTimer.Change(2000, -1)
  End Sub
  
  Private Sub HandleProcessingTimerTick(state As Object)
    If myContinueTimer Then
      Dim messages As List(Of String)
      ' Copying and clearing under the lock lets AddIncomingMessage keep appending while this
      ' batch is processed outside the lock.
      SyncLock myIncomingMessages
        messages = myIncomingMessages.ToList
        myIncomingMessages.Clear
      End SyncLock
      For Each receivedMessage In messages
        Try
          ProcessIncomingMessage( receivedMessage)
        Catch ex As Exception
          _logger.Error(ex, "{A2B088C6-C0F6-4ADA-9EBB-BED2AD9B602D}", $"Error processing incoming message: {receivedMessage}")
        End Try
      Next
      ' myContinueTimer is checked again under myTimerLock because Close may have disposed the
      ' timer and set it to Nothing during the batch.
      SyncLock myTimerLock
        If myContinueTimer Then myProcessingTimer.Change(2000, -1)
      End SyncLock
    End If
  End Sub
  
  Private Sub ProcessIncomingMessage(receviedMessage As String)
    Dim messageObject = JObject.Parse(receviedMessage)
    If IsMessageOfType(messageObject, GetType(BrivoVikJsonAuthenticationMessage)) Then
      ' TypeNameHandling.None makes the target type fixed here, so the "$type" field already
      ' checked above does not choose it.
      Dim authenticationMessage = messageObject.ToObject(Of BrivoVikJsonAuthenticationMessage)(JsonSerializer.Create(New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.None}))
      myClientVersion = authenticationMessage.ClientVersion
      Dim initializationMode = authenticationMessage.BrivoVikInitializationMode
      Dim initializationMessages As IEnumerable(Of String) = Nothing
      ' Any mode other than Simple or Full leaves initializationMessages as Nothing, so nothing is
      ' sent, but the mode is still stored below.
      Select Case initializationMode
      Case eBrivoVikInitializationMode.Simple
        initializationMessages = myCommunicationServer.GetSimpleInitializationMessagesForClient( myClientVersion)
      Case eBrivoVikInitializationMode.Full
        initializationMessages = GetFullInitializationMessagesForClient
      End Select
      If initializationMessages isnot Nothing Then
        For Each initMessage In initializationMessages
          If Not String.IsNullOrEmpty(initMessage) Then
            ' Each non-empty message goes out as UTF-8 bytes addressed to this client's id.
            myServerSocket.SendData(New BeldeVel.Core.NETStandard.ReadOnlyMemoryOwner(Of Byte)(System.Text.Encoding.UTF8.GetBytes(initMessage)), ClientId)
          End If
        Next
      End If
      BrivoVikInitializationMode = initializationMode
    End If
  End Sub
  
  ''' <summary>
  ''' Drops the assembly part of "$type" and compares the rest ordinally to the type's full name;
  ''' for example "A.B.Msg, Asm" has its comma at index 7 and gives "A.B.Msg". A missing "$type"
  ''' returns False.
  ''' </summary>
  Private Shared Function IsMessageOfType(aMessage As JObject, aType As Type) As Boolean
    Dim typeName = aMessage.Value(Of String)("$type")
    If typeName Is Nothing Then Return False
    Dim commaIndex = typeName.IndexOf(","c)
    Dim fullName = If(commaIndex >= 0, typeName.Substring(0, commaIndex), typeName).Trim()
    Return String.Equals(fullName, aType.FullName, StringComparison.Ordinal)
  End Function
  
  Private Function GetFullInitializationMessagesForClient() As IEnumerable(Of String)
    ' Uses the version from the latest authentication message, or 1 if none has arrived yet.
    Return myGetAllMessages(myClientVersion)
  End Function
  
  Public Sub Close()
    SyncLock myTimerLock
      If myContinueTimer Then
        myContinueTimer = False
        myProcessingTimer.Dispose
        myProcessingTimer = Nothing
      End If
    End SyncLock
  End Sub
  
  Public Sub AddIncomingMessage(message As String)
    ' Only the windows returned by the buffer are queued, and they are added under the same lock
    ' the timer callback takes.
    Dim windows = myStringReceiveBuffer.ReceiveData(message)
    SyncLock myIncomingMessages
      For Each windowMessage In windows
        myIncomingMessages.Add(windowMessage)
      Next
    End SyncLock
  End Sub
  
End Class
