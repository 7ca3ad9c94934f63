Imports System.Threading

Imports BeldeVel.Core.NETFramework.Helpers
Imports BeldeVel.Core.NETStandard.Communication
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication

Public Class WebDavInterface
  Implements ICommunicationInterface

  Private myWebDavClient As HHWebDavClient

  Private myTempDirectory As String
  Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))
  Private myMessageParser As Definitions.Communication.IWebDAVTSMessageParser
  Private myMessageReceiver As ITandSMessageRecevier
  Private myHost As String
  Private myUsername As String
  Private myPassword As String
  Private myTimer As System.Threading.Timer
  Dim myStopTimer As Boolean = False

#Region "ICommunicationInterface"

  Private myConnectionStatus As eSocketConnectionStatus = eSocketConnectionStatus.NotConnected
  Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
    Get
      Return New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {New CommunicationInterfaceConnectionStatusChangedItem(myConnectionStatus, "", "")}
    End Get
  End Property

  Public Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged

  Public ReadOnly Property MessageParser As IMessageParser Implements ICommunicationInterface.MessageParser
    Get
      Return myMessageParser
    End Get
  End Property

  Public Sub New(aMessageReceiver As ITandSMessageRecevier, aMessageParser As IWebDAVTSMessageParser, aSocketConnectionInformation As SocketConnectionInformation)
    myMessageParser = aMessageParser
    myMessageReceiver = aMessageReceiver
    myHost = "https://" & aSocketConnectionInformation.Host
    myUsername = aSocketConnectionInformation.UserName
    myPassword = aSocketConnectionInformation.Password
  End Sub

  ''' <summary>
  ''' On success the status is Connected, and polling starts 20 ms later. Any failure while creating
  ''' the temp directory, the client or the connection returns False and sets ConnectionError.
  ''' </summary>
  Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface

    Try
      myTempDirectory = WindowsFileHelpers.GetTemporaryDirectory("BrivoVik")

      myWebDavClient = New HHWebDavClient
      myWebDavClient.Host = myHost
      ' Credentials are attached only when a user name is given, so an empty user name means an
      ' anonymous connection.
      If Not String.IsNullOrEmpty(myUsername) Then
        myWebDavClient.Credentials = New System.Net.NetworkCredential(myUsername, myPassword)
      End If

      myWebDavClient.Connect()

      myConnectionStatus = eSocketConnectionStatus.Connected

      ' A one-shot timer with an infinite period, re-armed at the end of each tick, so ticks never
      ' overlap.
      myTimer = New System.Threading.Timer(AddressOf HandleTimerTick, Nothing, 20, System.Threading.Timeout.Infinite)

    Catch ex As Exception

      logger.Error(ex, "{FC6779F4-F851-4194-8668-287006767E79}", "Error connecting to WebDav Interface")
      myConnectionStatus = eSocketConnectionStatus.ConnectionError
      Return False

    End Try

    Return True

  End Function

  ''' <summary>
  ''' Only sets the flag. The next tick then returns without re-arming, which ends polling.
  ''' </summary>
  Public Sub StopInterface() Implements ICommunicationInterface.StopInterface

    myStopTimer = True
    myConnectionStatus = eSocketConnectionStatus.NotConnected

  End Sub


  ''' <summary>
  ''' The parser must also implement IFtpWebDAVTSMessageParser. If it does not, the cast throws, and
  ''' the exception is logged like a read error.
  ''' </summary>
  Private Sub HandleTimerTick(state As Object)

    If myStopTimer = True Then
      Exit Sub
    End If

    Try

      Dim messagesList = CType(myMessageParser, IFtpWebDAVTSMessageParser).ProcessStream(myWebDavClient)
      ' A Nothing result means there is nothing to forward, so the tick re-arms and polls again in
      ' 20 ms.
      If messagesList Is Nothing Then
        myTimer.Change(20, Timeout.Infinite)
        Exit Sub
      End If

      myMessageReceiver.AddMessagesToQueue(messagesList.ToList)

    Catch ex As Exception
      logger.Error(ex, "{B549E8A5-002E-4C32-908F-EF4B6D253EB4}", "Error reading WebDav server")
    End Try

    ' Re-arming also happens after a logged exception, so errors do not stop polling.
    myTimer.Change(20, Timeout.Infinite)

  End Sub


#End Region

End Class
