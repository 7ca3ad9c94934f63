Imports BrivoVik.Core.CS

Imports System.Text.RegularExpressions

Imports BrivoVik.Core.Definitions.Communication

Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages

Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports IndyCarSchema.Types
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

''' <summary>
''' Turns records replayed from a database of a timing and telemetry feed into arrays of
''' BaseTimingMessage. ProcessDatabaseStream reads the socket ID. A "V&lt;n&gt;-Timing",
''' "-Telemetry" or "-Location" prefix means the payload is a raw feed object: it is deserialized,
''' and its runtime type picks a handler on the timing or telemetry wrapper, which returns the
''' derived messages. Any other ID means the payload is an already serialized BaseTimingMessage.
''' Both paths put a RawTextMessage holding the payload first in the result and share the JSON
''' settings built in the constructor, whose nested binder limits which types a payload may name.
''' </summary>
<TSMessageParserAttribute("{17BD7417-CB27-4B2F-BE73-9ADFCF6EBBFB}", "ValraVia RIS Server", "1.0.0", IsResetScoreboardRequiredWhenReadHistory:=True)>
Public Class IndyCarRISMessageParser
    Implements IMessageParser
    Implements IDatabaseReplayTSMessageParser

    ''' <summary>
    ''' Kept for the parser's lifetime, so state the timing wrapper gathers in one call, such as
    ''' SessionStartTimeTicks, is still there for later records.
    ''' </summary>
    Private _timingSdk As TimingRisSdkWrapper
    Private _telemetrySdk As TelemetryRisSdkWrapper

    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))

    ''' <summary>
    ''' Used by both deserialization paths. The constructor configures it before any record is
    ''' processed.
    ''' </summary>
    Private mySerializeSettings As JsonSerializerSettings = New JsonSerializerSettings()

    Public Sub New(anOptions As CommunicationInterfaceOptions)


        ' With TypeNameHandling.All, Json.NET builds the class named by the payload's type field,
        ' which is what the TypeOf dispatch below depends on. The binder restricts which classes
        ' can be named.
        mySerializeSettings.TypeNameHandling = TypeNameHandling.All
        mySerializeSettings.SerializationBinder = New KnownTypesBinder()

        _timingSdk = New TimingRisSdkWrapper(Me, anOptions)
        _telemetrySdk = New TelemetryRisSdkWrapper(anOptions)
    End Sub

    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream

        Dim rawStreamData As String = streamData

        ' A socket ID ending in "GZipped" marks a compressed payload. Only the local copy is
        ' decompressed, and streamData stays as stored.
        If socketID.EndsWith("GZipped") Then
            rawStreamData = Utilities.Compression.GetUnGzippedString(streamData)
        End If

        ' Every message from this record gets this one local timestamp, not a time taken from the
        ' payload.
        Dim messageTime As DateTime = DateTime.Now

        ' For example, "V2-Timing" gives version 2 and service "Timing". The pattern is anchored
        ' at the start, so an ID such as "Location..." with no V prefix goes to the Else branch.
        Dim match = Regex.Match(socketID, "^V(\d+)-(Timing|Telemetry|Location)")
        If match.Success Then
            Dim version As Integer = Integer.Parse(match.Groups(1).Value)
            Dim serviceName As String = match.Groups(2).Value
            Dim dataObject = JsonConvert.DeserializeObject(rawStreamData, mySerializeSettings)
            Dim messageList = New List(Of BaseTimingMessage)
            ' The raw message holds the original, possibly still compressed, text and is always
            ' first in the list. A payload type that no branch matches yields only this message.
            messageList.Add(New RawTextMessage(messageTime, streamData, socketID))

            If serviceName = "Timing" Then

                If TypeOf dataObject Is FullSessionInformation Then

                    'Handle the full session message.
                    messageList.AddRange(_timingSdk.HandleFullSessionInformation(dataObject, messageTime))

                ElseIf TypeOf dataObject Is ReadHistoryResult Then
                    Dim readHistoryResult As ReadHistoryResult = dataObject

                    ' Laps and crossings already carry an elapsed time, but flags carry absolute
                    ' start ticks, so flags are rebased onto the session start. For example, a
                    ' start of 1,000,000 ticks and a flag at 1,500,000 give 500,000 ticks, or 50
                    ' ms.
                    Dim sessionStartTimeTicks As Long = _timingSdk.SessionStartTimeTicks
                    ' Entries of other types are logged and dropped. The rest are sorted by
                    ' elapsed time, and ties are ordered by the container's SortValue.
                    Dim historyList = readHistoryResult.Messages.Select(Function(x As Object) As TimeStampedMessageContainer
                                                                            If TypeOf x Is Lap Then
                                                                                Return New TimeStampedMessageContainer(CType(x, Lap).ElapsedTime, x)
                                                                            ElseIf TypeOf x Is LineCrossing Then
                                                                                Return New TimeStampedMessageContainer(CType(x, LineCrossing).ElapsedTime, x)
                                                                            ElseIf TypeOf x Is Flag Then
                                                                                Return New TimeStampedMessageContainer(TimeSpan.FromTicks(CType(x, Flag).FlagStartTimeTicks - sessionStartTimeTicks), x)
                                                                            Else
                                                                                logger.DebugExt("{36F86A4F-F4E2-41F3-A3B3-B8F14923887D}", "Unsupported message type in history: {0}", x.GetType().FullName)
                                                                                Return Nothing
                                                                            End If
                                                                        End Function).Where(Function(x As TimeStampedMessageContainer) x IsNot Nothing).
                                  OrderBy(Function(x As TimeStampedMessageContainer) x.ElapsedTime).
                                  ThenBy(Function(x As TimeStampedMessageContainer) x.SortValue).ToList
                    ' Rebuilds the history with only the kept messages, so the wrapper receives
                    ' them in chronological order.
                    readHistoryResult = New ReadHistoryResult((From x In historyList Select x.Message).ToList)

                    messageList.AddRange(_timingSdk.GetTimingHistoryMessages(readHistoryResult, version))
                ElseIf TypeOf dataObject Is CreatedCustomObject Then
                    HandleCreatedCustomObject(dataObject, messageList, version)
                ElseIf TypeOf dataObject Is ModifiedCustomObject Then
                    HandleModifiedCustomObject(dataObject, messageList, messageTime, version)

                ElseIf TypeOf dataObject Is TrackTemperatureInformation Then
                    ' Updates the wrapper only and adds no message to the result.
                    _timingSdk.ProcessTrackTemperature(dataObject)
                ElseIf TypeOf dataObject Is EntryListInformation Then
                    messageList.AddRange(_timingSdk.GetEntryListMessages(dataObject))
                ElseIf TypeOf dataObject Is Results Then
                    messageList.AddRange(_timingSdk.ProcessResults(dataObject))
                End If
            ElseIf serviceName = "Telemetry" OrElse serviceName = "Location" Then
                ' Both the Telemetry and the Location service accept either list type.
                If TypeOf dataObject Is IndyCarTelemetrySchema.Types.BaseTelemetryList Then
                    messageList.AddRange(_telemetrySdk.ProcessBaseTelemetryList(dataObject))
                ElseIf TypeOf dataObject Is IndyCarTelemetrySchema.Types.LocationTelemetryList Then
                    messageList.AddRange(_telemetrySdk.ProcessLocationTelemetryList(dataObject))
                End If
            End If
            Return messageList.ToArray
        Else
            ' This branch deserializes a finished BaseTimingMessage. A socket ID starting with
            ' "Location" or "Telemetry" sets the GPS validity, and any other ID leaves it as
            ' deserialized.
            Dim dataObject As BaseTimingMessage = JsonConvert.DeserializeObject(Of BaseTimingMessage)(rawStreamData, mySerializeSettings)
            If TypeOf dataObject Is CarGpsPointMessage Then
                ' LinkToLap is set on single GPS points only, not on the points inside a bulk
                ' message.
                CType(dataObject, CarGpsPointMessage).LinkToLap = True
                If socketID.StartsWith("Location") Then
                    DirectCast(dataObject, CarGpsPointMessage).Validity = eGpsPointValidity.Location
                ElseIf socketID.StartsWith("Telemetry") Then
                    DirectCast(dataObject, CarGpsPointMessage).Validity = eGpsPointValidity.Telemetry
                End If
            ElseIf TypeOf dataObject Is BulkCarGpsPointMessage Then
                Dim carGpsPointListMessage As BulkCarGpsPointMessage = DirectCast(dataObject, BulkCarGpsPointMessage)
                For Each carGpsPointMessage In carGpsPointListMessage.GpsPoints
                    If socketID.StartsWith("Location") Then
                        carGpsPointMessage.Validity = eGpsPointValidity.Location
                    ElseIf socketID.StartsWith("Telemetry") Then
                        carGpsPointMessage.Validity = eGpsPointValidity.Telemetry
                    End If
                Next
            End If
            ' The raw copy is stored compressed. If the ID lacks the suffix, the suffix is added
            ' and the text is gzipped, so the returned raw message carries a "GZipped" ID in every
            ' case. Its timestamp is UTC, unlike the local time used in the V branch.
            If Not socketID.EndsWith("GZipped") Then
                socketID &= "GZipped"
                streamData = Utilities.Compression.GetGzippedString(streamData)
            End If
            Return (New List(Of BaseTimingMessage) From {
                New RawTextMessage(DateTime.UtcNow, streamData, socketID),
                dataObject
            }).ToArray
        End If

    End Function

    ''' <summary>
    ''' Only these five object types produce messages. A created object of any other type adds
    ''' nothing to the list.
    ''' </summary>
    Private Sub HandleCreatedCustomObject(createdCustomObject As CreatedCustomObject, messages As List(Of BaseTimingMessage), version As Integer)

        If TypeOf createdCustomObject.CustomObject Is Lap Then
            messages.AddRange(_timingSdk.ProcessLap(createdCustomObject.CustomObject, version))
        ElseIf TypeOf createdCustomObject.CustomObject Is LineCrossing Then
            messages.AddRange(_timingSdk.ProcessLineCrossing(createdCustomObject.CustomObject, False, version))
        ElseIf TypeOf createdCustomObject.CustomObject Is Weather Then
            messages.AddRange(_timingSdk.ProcessWeather(createdCustomObject.CustomObject))
        ElseIf TypeOf createdCustomObject.CustomObject Is Message Then
            messages.AddRange(_timingSdk.ProcessRaceControlMessage(createdCustomObject.CustomObject))
        ElseIf TypeOf createdCustomObject.CustomObject Is Flag Then
            messages.AddRange(_timingSdk.ProcessFlag(createdCustomObject.CustomObject))
        End If

    End Sub

    ''' <summary>
    ''' A heartbeat only updates the wrapper. The message time is passed on only for runs.
    ''' </summary>
    Private Sub HandleModifiedCustomObject(modifiedCustomObject As ModifiedCustomObject, messages As List(Of BaseTimingMessage), messageTime As DateTime, version As Integer)
        If TypeOf modifiedCustomObject.CustomObject Is Lap Then
            messages.AddRange(_timingSdk.HandleModifiedLap(modifiedCustomObject.CustomObject))
        ElseIf TypeOf modifiedCustomObject.CustomObject Is Results Then
            messages.AddRange(_timingSdk.ProcessResults(modifiedCustomObject.CustomObject))
        ElseIf TypeOf modifiedCustomObject.CustomObject Is Run Then
            messages.AddRange(_timingSdk.ProcessRun(CType(modifiedCustomObject.CustomObject, Run), False, messageTime, version))
        ElseIf TypeOf modifiedCustomObject.CustomObject Is HeartBeat Then
            _timingSdk.ProcessHeartBeat(modifiedCustomObject.CustomObject)
        End If
    End Sub

    ''' <summary>
    ''' Limits the types that TypeNameHandling.All may create from a payload. The allowed ones are
    ''' some basic framework types, generic collections over allowed types, and types from the
    ''' assemblies of the listed message classes.
    ''' </summary>
    Private Class KnownTypesBinder
        Inherits DefaultSerializationBinder

        Private Shared ReadOnly AllowedAssemblies As New HashSet(Of Reflection.Assembly) From {
            GetType(BaseTimingMessage).Assembly, GetType(CarGpsPointMessage).Assembly, GetType(BulkCarGpsPointMessage).Assembly,
            GetType(FullSessionInformation).Assembly, GetType(ReadHistoryResult).Assembly, GetType(CreatedCustomObject).Assembly,
            GetType(ModifiedCustomObject).Assembly, GetType(TrackTemperatureInformation).Assembly, GetType(EntryListInformation).Assembly,
            GetType(Results).Assembly, GetType(Lap).Assembly, GetType(LineCrossing).Assembly, GetType(Flag).Assembly,
            GetType(Weather).Assembly, GetType(Message).Assembly, GetType(Run).Assembly, GetType(HeartBeat).Assembly,
            GetType(IndyCarTelemetrySchema.Types.BaseTelemetryList).Assembly, GetType(IndyCarTelemetrySchema.Types.LocationTelemetryList).Assembly}

        ''' <summary>
        ''' The base binder resolves the name first. An unresolved or disallowed type throws, and
        ''' nothing here catches that, so the whole ProcessDatabaseStream call fails with it.
        ''' </summary>
        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            Dim resolved As Type = MyBase.BindToType(assemblyName, typeName)
            If resolved IsNot Nothing AndAlso IsKnownType(resolved) Then Return resolved
            Throw New JsonSerializationException("Type is not permitted: " & typeName)
        End Function

        ''' <summary>
        ''' Checks recursively. An array is judged by its element type. For a generic type, every
        ''' type argument must pass first, and then any System.Collections.Generic definition or
        ''' Nullable is accepted. Other generics fall through to the assembly check. For example,
        ''' List(Of Lap) passes, but List(Of SomeUnlistedType) is rejected.
        ''' </summary>
        Private Shared Function IsKnownType(t As Type) As Boolean
            If t.IsArray Then Return IsKnownType(t.GetElementType())
            If t.IsGenericType Then
                For Each arg As Type In t.GetGenericArguments()
                    If Not IsKnownType(arg) Then Return False
                Next
                Dim definition As Type = t.GetGenericTypeDefinition()
                If definition.Namespace = "System.Collections.Generic" OrElse definition Is GetType(Nullable(Of )) Then Return True
            End If
            ' Built-in value types, enums, String and Object are allowed whatever assembly they
            ' come from.
            If t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Object) OrElse t Is GetType(Decimal) OrElse
               t Is GetType(DateTime) OrElse t Is GetType(DateTimeOffset) OrElse t Is GetType(TimeSpan) OrElse t Is GetType(Guid) Then Return True
            Return AllowedAssemblies.Contains(t.Assembly)
        End Function
    End Class

    ''' <summary>
    ''' Supplies no initialization messages, and callers receive Nothing rather than an empty array.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the index of the first BasicTimeCrossingMessage, AdvSectorTimeLineCrossing or
    ''' SpeedTrapCrossingMessage. For example, [raw, entry list, crossing] gives 2. If there is no
    ''' crossing the result is Count, and an empty list gives 0. Any exception is swallowed and the
    ''' index reached so far is returned, so a Nothing list also gives 0.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(completeMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim i As Integer = 0
        Try
            While i < completeMessageList.Count AndAlso
                   Not (TypeOf completeMessageList(i) Is BasicTimeCrossingMessage Or
                        TypeOf completeMessageList(i) Is AdvSectorTimeLineCrossing Or
                        TypeOf completeMessageList(i) Is SpeedTrapCrossingMessage)
                i += 1
            End While
        Catch ex As Exception
            'Just silently ignore a fast forward crash.
        End Try
        Return i
    End Function

End Class
