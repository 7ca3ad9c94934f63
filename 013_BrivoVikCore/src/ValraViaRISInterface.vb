' Connects to a RIS timing server, and optionally to a separate telemetry server, through two SDK
' wrappers, and forwards the messages they raise into the shared message receiver queue. The
' constructor reads credentials, dataset and session targets, and flags from the options
' dictionary. StartInterface then builds the timing wrapper and, when telemetry is enabled, the
' telemetry wrapper, and starts each one on a background task. Both wrappers feed
' HandleSendMessagesEvent, which can queue a gzipped JSON copy of the raw object before the parsed
' messages. The disconnect handlers publish the combined status and, when a wrapper will not
' reconnect by itself, replace it with a new one.
Imports System.Threading.Tasks
Imports BeldeVel.Core.NETStandard.Communication
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Newtonsoft.Json

Public Class ValraViaRISInterface
    Implements ICommunicationInterface
    Private Shared logger As ExtendedLogger = NLog.LogManager.LogFactory.GetCurrentClassLogger(Of ExtendedLogger)()

    ''' <summary>
    ''' TypeNameHandling.All writes .NET type names into the JSON, so the stored raw object can
    ''' later be deserialized back to its concrete type.
    ''' </summary>
    Private mySerializeSettings As JsonSerializerSettings = New JsonSerializerSettings() With {
                .TypeNameHandling = TypeNameHandling.All
            }

    ''' <summary>
    ''' Held while the status list is built from the two wrapper fields.
    ''' </summary>
    Private myConnectionStatusLockObject As Object = New Object
    Public Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged
    ''' <summary>
    ''' Builds a new list on every read, with one entry per wrapper that has been created. The list
    ''' is empty before StartInterface, has one entry with timing only, and has two once telemetry
    ''' has started. Stop does not clear the fields, so stopped wrappers still appear.
    ''' </summary>
    Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
        Get
            Dim retList As New List(Of CommunicationInterfaceConnectionStatusChangedItem)


            SyncLock myConnectionStatusLockObject
                If _timingSdk IsNot Nothing Then
                    retList.Add(New CommunicationInterfaceConnectionStatusChangedItem(_timingSdk.GetConnectionStatus(), myHost, _timingSdk.ConnectionStatusMessage))
                End If

                If _telemetrySdk IsNot Nothing Then
                    retList.Add(New CommunicationInterfaceConnectionStatusChangedItem(_telemetrySdk.GetConnectionStatus(), myTelemetryHost, _telemetrySdk.ConnectionStatusMessage))
                End If
            End SyncLock


            Return retList
        End Get
    End Property
    Private myTandSMessageReceiver As ITandSMessageRecevier
    Private myUserName As String
    Private myPassword As String
    Private myHost As String
    Private myTelemetryHost As String

    Private _options As CommunicationInterfaceOptions
    Private _readSessionHistory As Boolean = False
    Private _targetDataSetName As String = ""
    Private _targetSessionName As String = ""
    Private _readTelemetry As Boolean = False

    Private _timingSdk As TimingRisSdkWrapper
    Private _telemetrySdk As TelemetryRisSdkWrapper
    Private _messageParser As IMessageParser
    ReadOnly Property MessageParser As IMessageParser Implements ICommunicationInterface.MessageParser
        Get
            Return _messageParser
        End Get
    End Property
    ''' <summary>
    ''' Keys must match exactly, such as "DataSet Name" or "Read Telemetry". Flags compare
    ''' case-insensitively to "true", so "True" enables a flag, while "yes" or "1" leaves it False.
    ''' The host is read before the Try, outside its error handling. An exception while reading
    ''' options is logged, and any keys read before it stay set.
    ''' </summary>
    Public Sub New(aTandSMessageReceiver As ITandSMessageRecevier, aMessageParser As IMessageParser, aSocketConnectionInformation As SocketConnectionInformation, anOptions As CommunicationInterfaceOptions)
        _messageParser = aMessageParser
        myTandSMessageReceiver = aTandSMessageReceiver
        _options = anOptions
        Me.myHost = aSocketConnectionInformation.Host

        Try
            If anOptions IsNot Nothing Then
                If anOptions.AdditionalConnectionInformation.ContainsKey("Username") Then
                    myUserName = anOptions.AdditionalConnectionInformation("Username")
                End If

                If anOptions.AdditionalConnectionInformation.ContainsKey("Password") Then
                    myPassword = anOptions.AdditionalConnectionInformation("Password")
                End If

                If anOptions.AdditionalConnectionInformation.ContainsKey("DataSet Name") Then
                    _targetDataSetName = anOptions.AdditionalConnectionInformation("DataSet Name")
                End If

                If anOptions.AdditionalConnectionInformation.ContainsKey("Session") Then
                    ' Appending "" turns a Nothing value into an empty string before Trim runs.
                    _targetSessionName = (anOptions.AdditionalConnectionInformation("Session") & "").Trim
                End If

                If anOptions.AdditionalConnectionInformation.ContainsKey("Read Telemetry") Then
                    If anOptions.AdditionalConnectionInformation("Read Telemetry").ToLower = "true" Then
                        _readTelemetry = True
                    End If
                End If


                ' Telemetry is switched off again only when the "Telemetry Host" key is present
                ' with an empty value.
                If _readTelemetry Then
                    If anOptions.AdditionalConnectionInformation.ContainsKey("Telemetry Host") Then
                        If Not String.IsNullOrEmpty(anOptions.AdditionalConnectionInformation("Telemetry Host")) Then
                            myTelemetryHost = anOptions.AdditionalConnectionInformation("Telemetry Host")
                        Else
                            'This means it was checked, but the value for the host was not provided
                            _readTelemetry = False
                        End If
                    End If
                End If

                If anOptions.AdditionalConnectionInformation.ContainsKey("Read Session History") Then
                    If anOptions.AdditionalConnectionInformation("Read Session History").ToLower = "true" Then
                        Me._readSessionHistory = True
                    End If
                End If

            End If
        Catch ex As Exception
            logger.Error(ex, "{0BE050C5-6B38-44C5-89AA-0FC029BCB77F}", "Error processing the CommunicationInterfaceOptions")
        End Try


    End Sub

    ''' <summary>
    ''' Returns True once the wrappers are built and their start tasks are queued. Connection
    ''' failures appear only in the log and in ConnectionStatus.
    ''' </summary>
    Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface
        StartTimingSdk()

        If _readTelemetry Then
            StartTelemetrySdk()
        End If


        Return True
    End Function

    ''' <summary>
    ''' Raises the status first, so listeners see the disconnected state before any restart. When
    ''' the SDK will not reconnect, the old wrapper is detached and stopped, and StartTimingSdk puts
    ''' a new instance in the field.
    ''' </summary>
    Private Sub HandleTimingSdkDisconnected(sender As Object, e As RisSdkDisconnectedEventArgs)
        RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(ConnectionStatus, "ValraVia RIS Server"))

        If Not e.WillReconnect Then
            logger.InfoExt("{B165C5E5-9163-4D86-BA86-2359E6B1D903}", "RIS Timing connection lost with WillReconnect == false")
            StopTimingSdk()
            StartTimingSdk()
        End If
    End Sub
    Private Sub HandleTelemetrySdkDisconnected(sender As Object, e As RisSdkDisconnectedEventArgs)
        RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(ConnectionStatus, "ValraVia RIS Server"))
        If Not e.WillReconnect Then
            logger.InfoExt("{8018DB35-32B1-47F6-A7C5-10677C8A2307}", "RIS Telem connection lost with WillReconnect == false")
            StopTelemSdk()
            StartTelemetrySdk()
        End If
    End Sub

    ''' <summary>
    ''' Handles batches from both wrappers. The raw copy is saved only when SaveRawMessages is set
    ''' and there is either an active timing run or a configured session name. For example, with
    ''' Session "" and no active run, only the parsed messages are queued.
    ''' </summary>
    Private Sub HandleSendMessagesEvent(sender As Object, e As SendMessageEventArgs)
        For Each eachMessageContainer As RISMessageContainer In e.Messages

            If e.SaveRawMessages Then
                If (_timingSdk IsNot Nothing AndAlso _timingSdk.IsThereAnActiveRun) OrElse Not String.IsNullOrEmpty(_targetSessionName) Then
                    'no reason in saving the raw data unless there is an active timing session
                    Dim gZippedData As String
                    Dim rawMessage As RawTextMessage

                    ' The raw object is serialized with type names, gzipped and carried as a
                    ' string. Its source tag is e.Source with "GZipped" appended, so "Timing"
                    ' becomes "TimingGZipped".
                    gZippedData = CS.Utilities.Compression.GetGzippedString(JsonConvert.SerializeObject(eachMessageContainer.OriginalRawObject, mySerializeSettings))
                    rawMessage = New RawTextMessage(eachMessageContainer.ReceiveTime, gZippedData, e.Source & "GZipped")

                    myTandSMessageReceiver.AddSingleMessageToQueue(rawMessage)
                End If
            End If

            ' Parsed messages are always queued, after the raw copy of the same container.
            myTandSMessageReceiver.AddMessagesToQueue(eachMessageContainer.Messages.ToList)
        Next
    End Sub

    ''' <summary>
    ''' Before StartInterface this does nothing, because both helpers skip a Nothing wrapper.
    ''' </summary>
    Sub StopInterface() Implements ICommunicationInterface.StopInterface
        StopTimingSdk()
        StopTelemSdk()
    End Sub
    ''' <summary>
    ''' The handlers are removed before StopSdk, so events raised during shutdown no longer reach
    ''' this class.
    ''' </summary>
    Private Sub StopTimingSdk()
        If Not _timingSdk Is Nothing Then
            RemoveHandler _timingSdk.SendMessagesEvent, AddressOf HandleSendMessagesEvent
            RemoveHandler _timingSdk.RisSdkDisconnected, AddressOf HandleTimingSdkDisconnected
            _timingSdk.StopSdk()
        End If
    End Sub
    Private Sub StopTelemSdk()
        If Not _telemetrySdk Is Nothing Then
            RemoveHandler _telemetrySdk.SendMessagesEvent, AddressOf HandleSendMessagesEvent
            RemoveHandler _telemetrySdk.RisSdkDisconnected, AddressOf HandleTelemetrySdkDisconnected
            _telemetrySdk.StopSdk()
        End If
    End Sub
    Private Sub StartTimingSdk()
        ' Each call replaces _timingSdk. The previous instance should already be stopped and
        ' detached, as the disconnect handler does.
        _timingSdk = New TimingRisSdkWrapper(myHost, myUserName, myPassword, _targetDataSetName, _targetSessionName, _readSessionHistory, Me._messageParser, _options)
        AddHandler _timingSdk.SendMessagesEvent, AddressOf HandleSendMessagesEvent
        AddHandler _timingSdk.RisSdkDisconnected, AddressOf HandleTimingSdkDisconnected

        ' Start is awaited on the thread pool so the caller is not blocked. Failures are logged at
        ' Info level and not rethrown, and the returned task is not kept.
        Task.Run(
            Async Function()
                Try
                    logger.DebugExt("{FA45799B-6DF8-4C43-BFE9-C63AF7231E60}", "Starting timing SDK")
                    Await _timingSdk.Start
                    logger.DebugExt("{7D97ED87-B4C6-47A0-83C3-5300A5019C7C}", "Done starting timing SDK")
                Catch ex As Exception
                    logger.Info(ex, "{84BD96A0-1017-4BC8-8CD5-DA808FCBFDD8}", "Failed to start timing SDK wrapper")
                End Try
            End Function)
    End Sub
    Private Sub StartTelemetrySdk()
        ' The telemetry wrapper gets only the host, credentials and options, with no dataset,
        ' session or history settings.
        _telemetrySdk = New TelemetryRisSdkWrapper(myTelemetryHost, myUserName, myPassword, _options)
        AddHandler _telemetrySdk.SendMessagesEvent, AddressOf HandleSendMessagesEvent
        AddHandler _telemetrySdk.RisSdkDisconnected, AddressOf HandleTelemetrySdkDisconnected
        ' Started the same way as the timing wrapper: its handlers are attached before Start, and
        ' failures are only logged.
        Task.Run(
            Async Function()
                Try
                    logger.DebugExt("{EDC9C3EA-2144-4514-94FB-DD72BB4BFA18}", "Starting telemetry SDK")
                    Await _telemetrySdk.Start
                    logger.DebugExt("{0432C11F-3B1A-4454-B9E9-9796A019AC4B}", "Done starting telemetry SDK")
                Catch ex As Exception
                    logger.Info(ex, "{977C65CE-868E-4B6D-ABAF-2F43C19C3D1C}", "Failed to start telemetry SDK wrapper")
                End Try

            End Function)
    End Sub
End Class
