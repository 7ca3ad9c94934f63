' Polls a MySQL database on a fixed delay and feeds the timing messages the parser extracts into a
' message receiver. StartInterface opens the connection, queues the parser's initialization
' messages and arms a one-shot timer. Each tick reopens the connection if needed, lets the parser
' read from it, queues the results and re-arms the timer. StopInterface and the tick share myLock
' and the stop flag, so a tick never runs while the connection is being closed and the timer
' disposed.
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BeldeVel.Core.NETStandard.Logging
Imports System.Data.Common
Imports BrivoVik.Core.Definitions.Communication
Imports BeldeVel.Core.NETStandard.Communication
Imports MySqlConnector
Imports System.Threading

Public Class MySQLInterface : Implements ICommunicationInterface

    '*******************************************************************************************************
    ' Private Members 
    '*******************************************************************************************************
    Private conn As MySqlConnector.MySqlConnection
    ''' <summary>
    ''' Supplies both the initialization messages and the per-tick reading of the connection.
    ''' </summary>
    Private myMessageParser As IMySQLTSMessageParser
    Private myMessageReceiver As ITandSMessageRecevier


    Private myHost As String
    Private myPort As Integer
    Private myUsername As String
    Private myPassword As String
    Private myTimer As System.Threading.Timer
    ''' <summary>
    ''' Set under myLock by StopInterface and checked under the same lock by each tick, so a tick
    ''' already queued when stopping exits without touching the closed connection or disposed timer.
    ''' </summary>
    Private myStopTimer As Boolean = False
    Private myLock As New Object

    ''' <summary>
    ''' Only set by this class: Connected after a successful open, ConnectionError if starting
    ''' fails, NotConnected after stopping.
    ''' </summary>
    Private myConnectionStatus As eSocketConnectionStatus = eSocketConnectionStatus.NotConnected

    Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)


    '*******************************************************************************************************
    ' Events 
    '*******************************************************************************************************
    Public Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged

    '*******************************************************************************************************
    ' Properties 
    '*******************************************************************************************************

    ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
        Get
            ' The current status is read once so the list returned reports one consistent value.
            Dim status = myConnectionStatus
            Return New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {
                New CommunicationInterfaceConnectionStatusChangedItem(status, "", "")
            }
        End Get
    End Property

    Public ReadOnly Property MessageParser As IMessageParser Implements ICommunicationInterface.MessageParser
        Get
            Return myMessageParser
        End Get
    End Property

    '*******************************************************************************************************
    ' New 
    '*******************************************************************************************************
    Sub New(aMessageReceiver As ITandSMessageRecevier, aMessageParser As IMySQLTSMessageParser, aSocketConnectionInformation As SocketConnectionInformation)
        myMessageParser = aMessageParser
        myMessageReceiver = aMessageReceiver
        myHost = aSocketConnectionInformation.Host
        myPort = aSocketConnectionInformation.Port
        myUsername = aSocketConnectionInformation.UserName
        myPassword = aSocketConnectionInformation.Password
    End Sub

    '*******************************************************************************************************
    ' Start Interface 
    '*******************************************************************************************************
    Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface
        Dim myConnectionString As String
        Try
            Dim builder As New MySqlConnectionStringBuilder With {
                .Server = myHost,
                .Port = CUInt(myPort),
                .UserID = myUsername,
                .Password = myPassword,
                .Database = "ris_data",
                .SslMode = MySqlSslMode.Preferred
            }
            myConnectionString = builder.ConnectionString
            conn = New MySqlConnector.MySqlConnection(myConnectionString)
            ' If this throws, the following steps are skipped, so no initialization messages are
            ' queued and no timer is started.
            conn.Open()
            myConnectionStatus = eSocketConnectionStatus.Connected

            ' Send in any initialization messages 
            Dim initMsgs = myMessageParser.GetInitializationMessages()
            ' Initialization messages are queued before the timer exists, so they reach the
            ' receiver ahead of anything read by the first tick.
            If initMsgs IsNot Nothing Then
                myMessageReceiver.AddMessagesToQueue(initMsgs.ToList)
            End If

            ' Start the clock 
            myStopTimer = False
            ' A due time of 500 ms with a period of -1 fires only once; each tick re-arms it, so
            ' polling stays sequential.
            myTimer = New System.Threading.Timer(AddressOf HandleTimerTick, Nothing, 500, -1)
        Catch ex As Exception
            logger.Error(ex, "{42E55284-3D38-425C-BAA7-E134FF001ED8}", "Error connecting to MySQL Interface")
            myConnectionStatus = eSocketConnectionStatus.ConnectionError
        End Try
        ' True is returned on success and on failure alike; the outcome is recorded only in the
        ' connection status.
        Return True
    End Function


    '*******************************************************************************************************
    ' Stop Interface 
    '*******************************************************************************************************
    Sub StopInterface() Implements ICommunicationInterface.StopInterface
        SyncLock myLock
            myStopTimer = True
            myConnectionStatus = eSocketConnectionStatus.NotConnected
            ' Runs inside the lock, so it cannot close the connection while a tick is reading from
            ' it.
            conn.Close()
            myTimer?.Dispose()
        End SyncLock
    End Sub

    '*******************************************************************************************************
    ' Handle Timer Tick 
    '*******************************************************************************************************
    Private Sub HandleTimerTick(state As Object)
        SyncLock myLock
        ' Exit Sub inside SyncLock still releases the lock, and it skips the re-arm, which ends
        ' polling.
        If myStopTimer Then Exit Sub

        Try
            ' A dropped connection is reopened here; if that fails, the error is logged and the
            ' reopen is tried again on the next tick.
            If conn.State <> ConnectionState.Open Then
                conn.Open()
            End If
            Dim myMsgs As BaseTimingMessage() = myMessageParser.ProcessStream(conn)
            If myMsgs IsNot Nothing Then
                myMessageReceiver.AddMessagesToQueue(myMsgs.ToList)
            End If
        Catch ex As Exception
            logger.Error(ex, "{904DEB75-0D23-42EB-B01A-ADD0F840EDEC}", "Error reading MySQL database")
        End Try
        ' Re-arming after the work means the next read starts 500 ms after this one finishes, even
        ' when it failed, so slow reads never overlap.
        myTimer.Change(500, -1)
        End SyncLock
    End Sub

End Class
