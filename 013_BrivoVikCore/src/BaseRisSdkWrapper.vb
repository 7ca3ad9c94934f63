Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports VALRAVIA.RIS.Networking
Imports VALRAVIA.RIS.Sdk
Imports VALRAVIA.RIS.Sdk.Logging
Imports VALRAVIA.RIS.Sdk.Types
Imports BeldeVel.Core.NETStandard.Logging

''' <summary>
''' Manages the life cycle of a connection to a RIS server through IRisServerSdk and leaves data-set
''' handling to subclasses. Start waits for any earlier teardown, creates a new SDK instance,
''' subscribes to its state changes, connects with the stored host and credentials, fetches the data
''' sets and passes them to CreateAndSynchronizeDataSets. StopSdk detaches the handler and runs
''' Disconnect and Dispose on a background task; Start then waits up to 10 seconds for that task.
''' Each state change updates ConnectionStatusMessage and raises RisSdkDisconnected. Subclasses
''' publish parsed messages through SendMessages, which raises SendMessagesEvent.
''' </summary>
Public MustInherit Class BaseRisSdkWrapper

#Region "Interface"

    Public Event RisSdkDisconnected As EventHandler(Of RisSdkDisconnectedEventArgs)
    Public Event SendMessagesEvent As EventHandler(Of SendMessageEventArgs)

    Public ReadOnly Property ConnectionStatusMessage As String
        Get
            Return myConnectionStatusMessage
        End Get
    End Property

    Public Overridable Sub StopSdk()
        ' The field is cleared before the slow teardown, so GetConnectionStatus reports
        ' Disconnected at once and a following Start can assign a new instance; the local copy
        ' keeps the old instance for the background task.
        Dim aSdkToDispose As IRisServerSdk = _timingSdk   ' Local copy of timingSDK
        _timingSdk = Nothing
        If aSdkToDispose IsNot Nothing Then            ' Remove all event handlers
            RemoveHandler aSdkToDispose.ConnectionStateChanged, AddressOf HandleConnectionStateChanged
        End If

        ' Dispose and Disconnect asynchronously so we don't block the UI thread (the SDK can sometimes be slow - I've seen it take up to 10s)
        _disposalTask = Task.Run(Sub()
                                     ' Disconnect and Dispose are in separate Try blocks, so a
                                     ' failure in Disconnect still lets Dispose run. Errors are
                                     ' only logged, so the stored task never faults and Start's
                                     ' wait on it never throws.
                                     If aSdkToDispose IsNot Nothing Then
                                         Try
                                             aSdkToDispose.Disconnect()
                                         Catch ex As Exception
                                             logger.Debug(ex, "{B2BC5287-85FD-4829-BE16-074A39AAC5B5}", "Error disconnecting IRisServerSdk")
                                         End Try
                                         Try
                                             aSdkToDispose.Dispose() 'Disposing de _TimingSDK will also disconnect him
                                         Catch ex As Exception
                                             logger.Debug(ex, "{5E5402A1-88CC-4D13-8BB5-A579EB2D4D9D}", "Error disposing IRisServerSdk")
                                         End Try
                                     End If
                                 End Sub)
    End Sub

    ''' <summary>
    ''' The handler is attached before ConnectAsync, so state changes raised while connecting
    ''' already reach HandleConnectionStateChanged. Exceptions from ConnectAsync or GetDataSetsAsync
    ''' propagate unlogged; only failures in CreateAndSynchronizeDataSets are logged here before
    ''' being rethrown.
    ''' </summary>
    Public Overridable Async Function Start() As Task
        ' Wait for previous cleanup task to complete before creating new SDK instance
        ' This prevents multiple SDK instances from existing simultaneously
        Dim timeoutTask = Task.Delay(TimeSpan.FromSeconds(10))
        ' WhenAny only stops the waiting and does not cancel the disposal. After the 10 second
        ' timeout the old instance may still be disposing while the new one connects.
        Dim completedTask = Await Task.WhenAny(_disposalTask, timeoutTask)
        If completedTask Is timeoutTask Then
            logger.WarnExt("{98F739A4-91BC-4007-B58D-11667875E2DC}", "Previous SDK disposal timed out after 10s, proceeding with new connection")
        End If

        'Note: disposing the Sdk, or connecting to another Valravia server will cause all current connection to be lost without warning
        _timingSdk = RisServerSdkFactory.Create(Nothing)

        AddHandler _timingSdk.ConnectionStateChanged, AddressOf HandleConnectionStateChanged
        Await _timingSdk.ConnectAsync(_host, _username, _password, EncryptionMethod.None, Nothing)

        'ALways retrieve the datasets as connect also gather all meta info like drivers , transponders, ... on the valravia server. But only for reconnects (so not for a full GalveZa disconnect/connect
        Dim DataSets() As DataSet = Nothing
        ' 15000 is passed unchanged to GetDataSetsAsync, and the returned array goes straight to
        ' the subclass.
        DataSets = Await _timingSdk.Management.GetDataSetsAsync(15000)
        Try
            Await CreateAndSynchronizeDataSets(DataSets)
        Catch ex As Exception
            logger.Debug(ex, "{08F11956-F9E0-43A7-B62D-FF7A35121729}", "Failed to connect to RIS")
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Receives the array from GetDataSetsAsync as is. Any exception it throws makes Start fail
    ''' after the SDK has already connected.
    ''' </summary>
    Protected MustOverride Function CreateAndSynchronizeDataSets(dataSets() As DataSet) As Task

    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger) 'Get a logger specific for this class, hides the log-mechanism used. Can be replaced if needed

    Protected _timingSdk As IRisServerSdk
    Private _host As String
    Private _username As String
    Private _password As String
    Private _sdkName As String
    ''' <summary>
    ''' Starts as a completed task, so the first Start does not wait.
    ''' </summary>
    Private _disposalTask As Task = Task.CompletedTask

    ''' <summary>
    ''' With this constructor host, username, password and sdkName stay Nothing, and Start passes
    ''' those Nothing values to ConnectAsync.
    ''' </summary>
    Protected Sub New()

    End Sub

    Protected Sub New(host As String, username As String, password As String, sdkName As String)
        _host = host
        _username = username
        _password = password
        _sdkName = sdkName
    End Sub

    Private myConnectionStatusMessage As String

    ''' <summary>
    ''' Maps the SDK state onto the interface status. For example, Synchronizing and Connecting give
    ''' StartingUp, while Paused, Configuring and WaitingForServerConfiguration give Busy. A state
    ''' not listed throws NotSupportedException.
    ''' </summary>
    Public Function GetConnectionStatus() As BrivoVik.Core.Definitions.Communication.eCommunicationInterfaceStatus
        If _timingSdk Is Nothing Then
            Return (eCommunicationInterfaceStatus.Disconnected)
        End If

        Select Case _timingSdk.ConnectionState
            Case RisConnectionState.Configuring
                Return (eCommunicationInterfaceStatus.Busy)
            Case RisConnectionState.Faulted
                Return (eCommunicationInterfaceStatus.Error)
            Case RisConnectionState.WaitingForServerConfiguration
                Return (eCommunicationInterfaceStatus.Busy)
            Case RisConnectionState.Retrying
                Return (eCommunicationInterfaceStatus.Retrying)
            Case RisConnectionState.Connected
                Return (eCommunicationInterfaceStatus.Connected)
            Case RisConnectionState.Disconnecting
                Return (eCommunicationInterfaceStatus.Disconnected)
            Case RisConnectionState.Disconnected
                Return (eCommunicationInterfaceStatus.Disconnected)
            Case RisConnectionState.ServerStopping
                Return (eCommunicationInterfaceStatus.Disconnected)
            Case RisConnectionState.Uninitialized
                Return (eCommunicationInterfaceStatus.Disconnected)
            Case RisConnectionState.Paused
                Return (eCommunicationInterfaceStatus.Busy)
            Case RisConnectionState.Synchronizing
                Return (eCommunicationInterfaceStatus.StartingUp)
            Case RisConnectionState.Connecting
                Return (eCommunicationInterfaceStatus.StartingUp)
            Case Else
                Throw New NotSupportedException("Unknown RisConnectionState " & _timingSdk.ConnectionState)
        End Select
    End Function

#Region "IRisServerSdk connection status changed event handler"

    Private Sub HandleConnectionStateChanged(sender As Object, e As RisConnectionStateChangedEventArgs)
        logger.DebugExt("{C845D29A-0C22-4416-82EA-A6A2B72D6910}", $"{_sdkName} connection status {e.State} - {e.Message}")

        ' Keeps the latest SDK message for the ConnectionStatusMessage property.
        myConnectionStatusMessage = e.Message
        ' Raised on every state change, Connected included. WillReconnect is False only for
        ' Disconnected, so Retrying gives True and Disconnected gives False. It runs on whichever
        ' thread the SDK raises the event on.
        RaiseEvent RisSdkDisconnected(Me, New RisSdkDisconnectedEventArgs(e.State <> RisConnectionState.Disconnected)) 'This signals the MainForm to try a reconnect after a bit
    End Sub

    ''' <summary>
    ''' Wraps the single container in a one-element list, so subscribers always receive a sequence.
    ''' </summary>
    Protected Sub SendMessages(source As String, messages As RISMessageContainer, saveRawMessages As Boolean)
        RaiseEvent SendMessagesEvent(Me, New SendMessageEventArgs(source, New List(Of RISMessageContainer) From {messages}, saveRawMessages))
    End Sub

    Protected Sub SendMessages(source As String, messages As IEnumerable(Of RISMessageContainer), saveRawMessages As Boolean)
        RaiseEvent SendMessagesEvent(Me, New SendMessageEventArgs(source, messages, saveRawMessages))
    End Sub

#End Region

End Class

Public Class RisSdkDisconnectedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Set only by the constructor and exposed read-only.
    ''' </summary>
    Private _WillReconnect As Boolean

    Public ReadOnly Property WillReconnect As Boolean
        Get
            Return _WillReconnect
        End Get
    End Property

    Public Sub New(willReconnect As Boolean)
        _WillReconnect = willReconnect
    End Sub

End Class

''' <summary>
''' The fields are public and writable, so any subscriber can change them for handlers that run
''' later.
''' </summary>
Public Class SendMessageEventArgs
    Inherits EventArgs

    Public Source As String
    Public Messages As IEnumerable(Of RISMessageContainer)
    Public SaveRawMessages As Boolean

    Sub New(source As String, messages As IEnumerable(Of RISMessageContainer), saveRawMessages As Boolean)
        Me.Source = source
        Me.Messages = messages
        Me.SaveRawMessages = saveRawMessages
    End Sub
End Class

''' <summary>
''' Keeps the timing messages parsed from one received item together with the raw SDK object and the
''' time it was received.
''' </summary>
Public Class RISMessageContainer
    Public Messages As IEnumerable(Of BaseTimingMessage)
    Public OriginalRawObject As Object
    Public ReceiveTime As DateTime

    Sub New(messages As IEnumerable(Of BaseTimingMessage), originalRawObject As Object, receiveTime As DateTime)
        Me.ReceiveTime = receiveTime
        Me.Messages = messages
        Me.OriginalRawObject = originalRawObject
    End Sub
End Class
