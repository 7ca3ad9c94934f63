Imports System.Net
Imports System.IO
Imports System.Threading

Imports System.Net.FtpClient

Imports WinSCP
Imports BeldeVel.Core.NETFramework.Helpers
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication
Imports BeldeVel.Core.NETStandard.Communication
Imports GalveZa.Core.Definitions
Imports BeldeVel.Core.NETStandard.Logging

''' <summary>
''' Polls an FTP server through one of three client wrappers, parses each read into timing messages
''' and queues them on the receiver, driven by a one-shot timer that re-arms itself after every
''' tick.
''' </summary>
Public Class FtpInterface : Implements ICommunicationInterface

    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    Private myHHDefaultFtpClient As HHDefaultFtpClient
    Private myHHFluentFtpClient As HHFluentFtpClient
    Private myHHWinSCPFtpClient As HHWinSCPFtpClient
    ''' <summary>
    ''' Set by StartInterface to match the one client field it created; HandleTimerTick dispatches
    ''' on it, so the other two client fields stay Nothing.
    ''' </summary>
    Private mySelectedFTP As eFTP
    Private myTempDirectory As String

    Private myMessageParser As IFtpTSMessageParser

    Public ReadOnly Property MessageParser As BrivoVik.Core.Definitions.Communication.IMessageParser Implements BrivoVik.Core.Definitions.Communication.ICommunicationInterface.MessageParser
        Get
            Return myMessageParser
        End Get
    End Property

    Private myMessageReceiver As ITandSMessageRecevier

    Private myHost As String
    Private myPort As Integer
    Private myUsername As String
    Private myPassword As String
    Private myConnectionTimeoutInMilliseconds As Integer
    Private myFtpClient As String
    ''' <summary>
    ''' Created with period Timeout.Infinite, so each tick fires once and is re-armed with Change at
    ''' its end; the next tick starts 20 ms after the previous one finished, and ticks never
    ''' overlap.
    ''' </summary>
    Private myTimer As System.Threading.Timer
    Private myTimerCounter As Integer
    ''' <summary>
    ''' StopInterface sets this flag; a tick that sees it does nothing and does not re-arm the
    ''' timer, so polling ends after the current tick.
    ''' </summary>
    Private myStopTimer As Boolean = False
    Private myConnectionStatus As eCommunicationInterfaceStatus = eCommunicationInterfaceStatus.Init

    ''' <summary>
    ''' Returns a fresh single-item list holding the current status with empty strings for the other
    ''' two fields; the message passed to UpdateConnectionStatus is not kept here.
    ''' </summary>
    Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
        Get
            Dim aStatus = myConnectionStatus
            Return New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {
                New CommunicationInterfaceConnectionStatusChangedItem(aStatus, "", "")
            }
        End Get
    End Property

    Public Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged

    ''' <summary>
    ''' Raises ConnectionStatusChanged only on an actual change, so repeated calls with the same
    ''' status are silent, and their message is dropped.
    ''' </summary>
    Private Sub UpdateConnectionStatus(newStatus As eCommunicationInterfaceStatus, ByVal message As String)
        Dim previousStatus = myConnectionStatus
        myConnectionStatus = newStatus

        If previousStatus <> newStatus Then
            Dim aList As List(Of CommunicationInterfaceConnectionStatusChangedItem) = New List(Of CommunicationInterfaceConnectionStatusChangedItem)
            aList.Add(New CommunicationInterfaceConnectionStatusChangedItem(myConnectionStatus, "", message))
            Dim aInfo = New CommunicationInterfaceConnectionChangedEventArgs(aList, "Swiss Timing")

            RaiseEvent ConnectionStatusChanged(Me, aInfo)
        End If
    End Sub

    ''' <summary>
    ''' Host, port, credentials and client choice come from the connection information, but the
    ''' timeout is always 5000 ms.
    ''' </summary>
    Public Sub New(ByVal aMessageReceiver As ITandSMessageRecevier, ByVal aMessageParser As IFtpTSMessageParser, ByVal aSocketConnectionInformation As SocketConnectionInformation)
        myMessageParser = aMessageParser
        myMessageReceiver = aMessageReceiver
        myHost = aSocketConnectionInformation.Host
        myPort = aSocketConnectionInformation.Port
        myUsername = aSocketConnectionInformation.UserName
        myPassword = aSocketConnectionInformation.Password
        myConnectionTimeoutInMilliseconds = 5 * 1000
        myFtpClient = aSocketConnectionInformation.FtpClient

        ' The parser must also implement IFtpWebDAVTSMessageParser, or this DirectCast throws
        ' InvalidCastException and the object is never built.
        AddHandler DirectCast(myMessageParser, IFtpWebDAVTSMessageParser).ErrorReceivedFromTSServer, AddressOf HandleErrorReceivedFromTSServer
    End Sub

    ''' <summary>
    ''' Errors reported by the server through the parser are logged and turn the status into
    ''' InterfaceError, carrying the server's text in the event.
    ''' </summary>
    Private Sub HandleErrorReceivedFromTSServer(sender As Object, e As ErrorReceivedFromTSServerEventArgs)

        logger.Error("{B8A7C9D1-2E4F-4A3B-9C1D-5E7F8A9B0C2D}", "Error received from TS server: " & e.MessageFromServer)
        UpdateConnectionStatus(eCommunicationInterfaceStatus.InterfaceError, e.MessageFromServer)
    End Sub

    ''' <summary>
    ''' Returns False after setting ConnectTimeout or ConnectFailed; the polling timer is only
    ''' created when a client connected, so a failed start never polls.
    ''' </summary>
    Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface
        Try
            UpdateConnectionStatus(eCommunicationInterfaceStatus.Connecting, "")
            'Depends on which FTP client you want to use.
            myTempDirectory = WindowsFileHelpers.GetTemporaryDirectory("BrivoVik")

            ' Matching is case-insensitive: "alternate" or "fluent" picks the Fluent wrapper,
            ' "old" or "default" the default wrapper, and any other value picks WinSCP. A Nothing
            ' value throws on ToLower and ends up as ConnectFailed.
            If (myFtpClient.ToLower = "alternate" OrElse myFtpClient.ToLower = "fluent") Then
                myHHFluentFtpClient = New HHFluentFtpClient()
                myHHFluentFtpClient.Host = myHost
                myHHFluentFtpClient.Port = myPort
                myHHFluentFtpClient.ConnectTimeout = myConnectionTimeoutInMilliseconds
                myHHFluentFtpClient.ReadTimeout = myConnectionTimeoutInMilliseconds
                myHHFluentFtpClient.DataConnectionConnectTimeout = myConnectionTimeoutInMilliseconds
                myHHFluentFtpClient.DataConnectionReadTimeout = myConnectionTimeoutInMilliseconds
                ' Credentials are set only when a user name is given; otherwise the wrapper's own
                ' default applies.
                If (Not String.IsNullOrEmpty(myUsername)) Then
                    myHHFluentFtpClient.Credentials = New NetworkCredential(myUsername, myPassword)
                End If
                myHHFluentFtpClient.Connect()

                UpdateConnectionStatus(eCommunicationInterfaceStatus.Connected, "")
                mySelectedFTP = eFTP.FluentFTP

            ElseIf (myFtpClient.ToLower = "old" OrElse myFtpClient.ToLower = "default") Then
                myHHDefaultFtpClient = New HHDefaultFtpClient()
                myHHDefaultFtpClient.Host = myHost
                myHHDefaultFtpClient.Port = myPort
                myHHDefaultFtpClient.ConnectTimeout = myConnectionTimeoutInMilliseconds
                myHHDefaultFtpClient.ReadTimeout = myConnectionTimeoutInMilliseconds
                myHHDefaultFtpClient.DataConnectionConnectTimeout = myConnectionTimeoutInMilliseconds
                myHHDefaultFtpClient.DataConnectionReadTimeout = myConnectionTimeoutInMilliseconds
                If (Not String.IsNullOrEmpty(myUsername)) Then
                    myHHDefaultFtpClient.Credentials = New NetworkCredential(myUsername, myPassword)
                End If
                myHHDefaultFtpClient.Connect()

                UpdateConnectionStatus(eCommunicationInterfaceStatus.Connected, "")
                mySelectedFTP = eFTP.DotNetFTP

            Else

                ' The WinSCP wrapper opens its session inside its constructor, so there is no
                ' separate Connect call and connection errors surface from this line.
                myHHWinSCPFtpClient = New HHWinSCPFtpClient(myHost, myUsername, myPassword, myPort, myConnectionTimeoutInMilliseconds)
                UpdateConnectionStatus(eCommunicationInterfaceStatus.Connected, "")
                mySelectedFTP = eFTP.WinSCPFTP

            End If

            ' The first tick runs 20 ms after a successful start.
            myTimer = New System.Threading.Timer(AddressOf HandleTimerTick, Nothing, 20, Timeout.Infinite)
            myTimerCounter = 0

        Catch ex As TimeoutException
            logger.Error(ex, "{801F9D04-625B-4D12-8697-9CFDE0036942}", "Timeout connecting to FTP Interface")
            UpdateConnectionStatus(eCommunicationInterfaceStatus.ConnectTimeout, "")
            Return False
        Catch ex As Exception
            logger.Error(ex, "{801F9D04-625B-4D12-8697-9CFDE0036942}", "Error connecting to Ftp Interface")
            UpdateConnectionStatus(eCommunicationInterfaceStatus.ConnectFailed, "")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Only raises the stop flag and reports Init; a tick already running completes, and no client
    ''' is closed here.
    ''' </summary>
    Public Sub StopInterface() Implements ICommunicationInterface.StopInterface
        myStopTimer = True
        UpdateConnectionStatus(eCommunicationInterfaceStatus.Init, "")
    End Sub

    Private Sub HandleTimerTick(ByVal state As Object)
        Dim aMessages As BaseTimingMessage()
        Dim aMessageList As List(Of BaseTimingMessage)

        If (myStopTimer = False) Then
            Try

                aMessages = Nothing

                ' Each wrapper is passed to the parser's ProcessStream, which does the reading and
                ' returns the messages.
                If (mySelectedFTP = eFTP.DotNetFTP) Then
                    aMessages = DirectCast(myMessageParser, IFtpWebDAVTSMessageParser).ProcessStream(myHHDefaultFtpClient)
                ElseIf (mySelectedFTP = eFTP.FluentFTP) Then
                    aMessages = DirectCast(myMessageParser, IFtpWebDAVTSMessageParser).ProcessStream(myHHFluentFtpClient)
                ElseIf (mySelectedFTP = eFTP.WinSCPFTP) Then
                    aMessages = DirectCast(myMessageParser, IFtpWebDAVTSMessageParser).ProcessStream(myHHWinSCPFtpClient)
                End If

                ' Nothing means there was nothing to queue; the timer is re-armed and the tick
                ' ends without touching the counter.
                If (aMessages Is Nothing) Then
                    myTimer.Change(20, Timeout.Infinite)
                    Exit Sub
                End If

                aMessageList = aMessages.ToList()

                myMessageReceiver.AddMessagesToQueue(aMessageList)

            Catch ex As TimeoutException
                logger.Error(ex, "{49401452-B033-4EEB-AFDB-231756A2223D}", "Timeout reading FTP server")
                UpdateConnectionStatus(eCommunicationInterfaceStatus.ReadTimeOut, "")

                Try

                    ' Only a WinSCP session is reconnected after a read timeout; the other clients
                    ' are left as they are and simply retried on the next tick.
                    If (mySelectedFTP = eFTP.WinSCPFTP) Then

                        ' The session is closed only if it is still open, then reopened with the
                        ' options stored when it was first built.
                        If myHHWinSCPFtpClient.Session.Opened Then
                            myHHWinSCPFtpClient.Session.Close()
                        End If

                        myHHWinSCPFtpClient.Session.Open(myHHWinSCPFtpClient.SessionOptions)
                        UpdateConnectionStatus(eCommunicationInterfaceStatus.Connected, "")
                    End If

                Catch ex1 As TimeoutException
                    logger.Error(ex1, "{93EEE821-4A4E-4ADF-931C-ECDA3569A148}", "Timeout restarting FTP client")
                    UpdateConnectionStatus(eCommunicationInterfaceStatus.ConnectTimeout, "")
                Catch ex1 As Exception
                    logger.Error(ex1, "{93EEE821-4A4E-4ADF-931C-ECDA3569A148}", "Error restarting FTP client")
                    ' A reopen failure other than a timeout is reported as FileNotFound.
                    UpdateConnectionStatus(eCommunicationInterfaceStatus.FileNotFound, "")
                End Try

            Catch ex As Exception

                logger.Error(ex, "{49401452-B033-4EEB-AFDB-231756A2223D}", "Error reading FTP server")

                ' Detected by message text. The parser's RaiseErrorReceivedFromTSServer is
                ' expected to fire ErrorReceivedFromTSServer, which
                ' HandleErrorReceivedFromTSServer picks up, logging again and setting
                ' InterfaceError with the message; the update below then repeats the same status
                ' and raises no second event.
                If (ex.Message.Contains("No such file or directory")) Then

                    DirectCast(myMessageParser, IFtpWebDAVTSMessageParser).RaiseErrorReceivedFromTSServer(ex.Message, $"{myHost}:{myPort.ToString}")

                    UpdateConnectionStatus(eCommunicationInterfaceStatus.InterfaceError, ex.Message)
                    ' This path skips the reconnect attempt and the counter increment.
                    myTimer.Change(20, Timeout.Infinite)
                    Exit Sub

                End If

                ' Any other read error sets InterfaceError with an empty message before the same
                ' WinSCP-only reconnect as the timeout branch.
                UpdateConnectionStatus(eCommunicationInterfaceStatus.InterfaceError, "")

                Try

                    If (mySelectedFTP = eFTP.WinSCPFTP) Then

                        If myHHWinSCPFtpClient.Session.Opened Then
                            myHHWinSCPFtpClient.Session.Close()
                        End If

                        myHHWinSCPFtpClient.Session.Open(myHHWinSCPFtpClient.SessionOptions)
                        UpdateConnectionStatus(eCommunicationInterfaceStatus.Connected, "")
                    End If

                Catch ex1 As Exception
                    logger.Error(ex1, "{93EEE821-4A4E-4ADF-931C-ECDA3569A148}", "Error restarting FTP client")
                    UpdateConnectionStatus(eCommunicationInterfaceStatus.FileNotFound, "")
                End Try

            End Try

            ' Re-armed here after a successful read and after both exception branches, so polling
            ' continues through errors until StopInterface is called.
            myTimer.Change(20, Timeout.Infinite)
            myTimerCounter += 1
        End If

    End Sub

End Class
