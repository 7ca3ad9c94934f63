' Parses Al Kamel timing data for a North American series by extending a shared Al Kamel protocol
' parser, mapping its track-status strings and sending telemetry streams to an optional telemetry
' reader. The constructor that takes connection options reads key/value settings and may create
' that reader, whose callback raises RequestSendTimingData with the messages it produces. Socket
' connection events start and stop the reader. Both ProcessDatabaseStream overloads try the
' telemetry path first and fall back to the base parser only when the socket ID does not start
' with "IMSATelem".
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages

<TSMessageParser("{6A6FE3D0-99D4-4D62-B15A-EB8A2FE4C614}",
                 "Al Kamel V2 North America",
                 "1.0.0",
                 IsResetScoreboardRequiredWhenReadHistory:=True)>
Public Class AlKamelPremiumImsa
    Inherits AlKamelPremiumProtocol
    Implements IRequestSendTimingDataMessageParser
    Implements IServerReadHistoryTSMessageParser


    ''' <summary>
    ''' These hold settings that arrive before "enable telemetry reading" creates the reader, and
    ''' they are applied to it when it is built. Nothing means never set, so the reader keeps its
    ''' own value.
    ''' </summary>
    Private myRecordTelemetryInDatabase As Boolean? = Nothing
    Private myEnergyRefillRate As Double? = Nothing

#Region "Independent Telemetry Timing Data"
    ''' <summary>
    ''' This stays Nothing unless telemetry reading is enabled, so every use checks for Nothing
    ''' first.
    ''' </summary>
    Private _imsaTelemetryReader As CS.CommunicationInterfaces.ImsaTelemetryReader

    Public Event RequestSendTimingData As EventHandler(Of RequestSendTimingDataEventArgs) Implements IRequestSendTimingDataMessageParser.RequestSendTimingData

    ''' <summary>
    ''' The reader's callback calls this because a lambda cannot raise the event directly.
    ''' </summary>
    Public Sub RaiseRequestSendTimingData(messages As List(Of BaseTimingMessage))
        RaiseEvent RequestSendTimingData(Me, New RequestSendTimingDataEventArgs(messages))
    End Sub

#End Region

    Public Sub New()
        MyBase.New(True)
        PROTOCOL_ID = Guid.Parse("{6A6FE3D0-99D4-4D62-B15A-EB8A2FE4C614}")
    End Sub

    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(True, aConnectionOptions)
        PROTOCOL_ID = Guid.Parse("{6A6FE3D0-99D4-4D62-B15A-EB8A2FE4C614}")

        ' Keys match in any letter case, and unknown keys are ignored. Key order matters: settings
        ' seen before the reader exists are buffered in the nullable fields, and settings seen
        ' after it exists go straight to the reader.
        For Each connectionInfo In aConnectionOptions.AdditionalConnectionInformation
            Select Case connectionInfo.Key.ToLower
                Case "enable telemetry reading"
                    ' Only the text "true", in any letter case, enables telemetry, so Nothing or
                    ' any other value leaves it off.
                    If Not connectionInfo.Value Is Nothing AndAlso connectionInfo.Value.ToLower.Equals("true") Then
                        _imsaTelemetryReader = New CS.CommunicationInterfaces.ImsaTelemetryReader(
                            Sub(x)
                                RaiseRequestSendTimingData(x)
                            End Sub)
                        If myRecordTelemetryInDatabase.HasValue Then
                            _imsaTelemetryReader.RecordTelemetryInDatabase = myRecordTelemetryInDatabase.Value
                        End If
                        If myEnergyRefillRate.HasValue Then
                            _imsaTelemetryReader.EnergyRefillRate = myEnergyRefillRate.Value
                        End If
                    End If
                Case "record telemetry in the database"
                    If _imsaTelemetryReader Is Nothing Then
                        ' Once the key is present, Nothing or any value other than "true" stores
                        ' False rather than leaving the setting unset.
                        myRecordTelemetryInDatabase = (Not connectionInfo.Value Is Nothing AndAlso connectionInfo.Value.ToLower = "true")
                    Else
                        _imsaTelemetryReader.RecordTelemetryInDatabase = (Not connectionInfo.Value Is Nothing AndAlso connectionInfo.Value.ToLower = "true")
                    End If
                Case "energy refill rate"
                    If Not connectionInfo.Value Is Nothing Then
                        Dim aDoubleValue As Double = -1
                        ' Text that does not parse is ignored, so the rate is left as it was.
                        If Double.TryParse(connectionInfo.Value, aDoubleValue) Then
                            If _imsaTelemetryReader Is Nothing Then
                                myEnergyRefillRate = aDoubleValue
                            Else
                                _imsaTelemetryReader.EnergyRefillRate = aDoubleValue
                            End If
                        End If
                    End If
                Case "speed trap defined"
                    If Not connectionInfo.Value Is Nothing AndAlso connectionInfo.Value.ToLower.Equals("true") Then
                        ' This can only switch the speed trap on; a value of "false" does not
                        ' clear an earlier True.
                        Me._isSpeedTrapDefined = True
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Both "FULL_YELLOW" and "SAFETY_CAR" map to Yellow, and any other string gives Unknown.
    ''' </summary>
    Protected Overrides Function GetTrackStatusFromTypeString(typeString As String) As eTrackStatus

        Select Case typeString
            Case "GREEN"
                Return eTrackStatus.Green
            Case "RED"
                Return eTrackStatus.Red
            Case "FULL_YELLOW"
                Return eTrackStatus.Yellow
            Case "SAFETY_CAR"
                Return eTrackStatus.Yellow
            Case "FINISH"
                Return eTrackStatus.Finish
        End Select
        Return eTrackStatus.Unknown
    End Function

    Public Overrides Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs)
        MyBase.HandleSocketConnectionMade(args)
        ' The null-conditional call makes this do nothing when telemetry is disabled.
        _imsaTelemetryReader?.Start()
    End Sub

    Public Overrides Sub HandleSocketConnectionEnded()
        MyBase.HandleSocketConnectionEnded()
        _imsaTelemetryReader?.Stop()
    End Sub

    ''' <summary>
    ''' This returns True for every telemetry socket, even when it produces nothing, so the caller
    ''' never passes telemetry to the base parser. In those cases messages stays Nothing.
    ''' </summary>
    Private Function TryProcessImsaTelemetryStream(streamData As String, socketID As String, createRawTextMessage As Boolean, ByRef messages As BaseTimingMessage()) As Boolean
        messages = Nothing
        If Not socketID.StartsWith("IMSATelem") Then
            Return False
        End If
        ' In a read-history mode, live telemetry is dropped until history has arrived. File replay
        ' skips this wait.
        If Not myReadHistoryMode = eReadHistory.None AndAlso Not myHasReceivedReadHistory AndAlso Not myIsFileReplay Then
            Return True
        End If
        If _imsaTelemetryReader Is Nothing Then
            Return True
        End If
        ' Telemetry that arrives before a session name is known is dropped.
        If String.IsNullOrEmpty(myCurrentSessionName) Then
            Return True
        End If
        Dim adjustedStreamData = streamData
        ' Only this exact ID is decompressed, and other "IMSATelem" IDs are read as plain text.
        If socketID = "IMSATelemGzipped" Then
            adjustedStreamData = CS.Utilities.Compression.GetUnGzippedString(streamData)
        End If
        messages = _imsaTelemetryReader.ProcessDbStream(adjustedStreamData, createRawTextMessage).ToArray

        Return True
    End Function

    Public Overrides Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage()
        Dim aMessages As BaseTimingMessage() = Nothing
        ' The live path asks the reader for raw text messages.
        If (TryProcessImsaTelemetryStream(streamData, socketID, True, aMessages)) Then
            Return aMessages
        End If
        Return MyBase.ProcessDatabaseStream(streamData, socketID)
    End Function

    Public Overloads Function ProcessDatabaseStream(streamData As String, socketID As String, options As ServerReadHistoryOptions) As BaseTimingMessage() Implements IServerReadHistoryTSMessageParser.ProcessDatabaseStream
        Dim aMessages As BaseTimingMessage() = Nothing
        ' The history path passes False for raw text, and options is not used by either branch.
        If TryProcessImsaTelemetryStream(streamData, socketID, False, aMessages) Then
            Return aMessages
        End If
        Return MyBase.ProcessDatabaseStream(streamData, socketID)
    End Function
End Class
