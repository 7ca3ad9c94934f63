' Builds one shared System.Text.Json message serializer for BaseTimingMessage and the types
' derived from it. Initialize creates the resolver and options, passes the options through
' RegisterAllMessages and the legacy property-name registration, and then publishes the serializer
' through MessageSerializer. Until Initialize has run, MessageSerializer is Nothing.
' RegisterAllMessages is public, so it can also fill other options objects with the same type
' list.
Imports BeldeVel.Core.NETStandard.Serialization
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication.Serialization
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages

Public Module MessageSerialization

    ''' <summary>
    ''' Stays Nothing until Initialize runs; callers must run Initialize before using it.
    ''' </summary>
    Public Property MessageSerializer As IMessageSerializer(Of BaseTimingMessage)

    ''' <summary>
    ''' Guards Initialize so its body runs at most once per process.
    ''' </summary>
    Private _isRun As Boolean = False
    ''' <summary>
    ''' [HIGHEST PRIORITY] Initializes <see cref="MessageSerializer"/> and associated objects with a default configuration.
    ''' </summary>
    Public Sub Initialize()
        ' The flag is set before any setup work happens. If a later step throws, later calls still
        ' exit early, and MessageSerializer stays Nothing or keeps its earlier value.
        If _isRun = False Then
            _isRun = True
        Else
            Exit Sub
        End If

        ' The map starts with the base type BaseTimingMessage paired with an empty list of
        ' derived-type entries. It is handed to the resolver together with the string "t".
        Dim derivedTypes As New System.Collections.Generic.Dictionary(Of Type, List(Of DerivedTypeInfo)) From {
            {GetType(BaseTimingMessage), New List(Of DerivedTypeInfo)}
        }

        Dim resolver As New HHJsonTypeInfoResolver("t", derivedTypes)
        ' Registering a library modifier on the resolver applies it to every type the resolver
        ' describes, alongside the null-skipping setting on the options.
        resolver.Modifiers.Add(AddressOf BeldeVel.Core.NETStandard.Serialization.JsonTypeInfoResolverModifiers.IgnoreEmptyCollections)
        ' WhenWritingNull makes the serializer leave out properties whose value is null instead of
        ' writing them as JSON null.
        Dim options As New JsonSerializerOptions() With {
            .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull,
            .TypeInfoResolver = resolver
        }
        ' One options object collects every registration below and is then given to the
        ' serializer, so every step that changes it must come before the serializer is
        ' constructed.
        Dim defaultMessageSerializerOptions As New MessageSerializerOptions(Of BaseTimingMessage)(options)
        ' Message types are registered before the legacy property-name handling, so that handling
        ' runs with the full type list already in the options.
        RegisterAllMessages(defaultMessageSerializerOptions)
        LegacyPropertyNameCustomSerializer.RegisterForAll(defaultMessageSerializerOptions)
        ' Created last, after all registrations have been applied to the options it receives.
        MessageSerializer = New SystemTextJsonMessageSerializer(Of BaseTimingMessage)(defaultMessageSerializerOptions)
    End Sub

    ''' <summary>
    ''' Makes 49 calls, each pairing a string name with a concrete message type. All 49 names are
    ''' different. Some names are short (for example "lap" for BasicTimeCrossingMessage and "hb" for
    ''' HeartbeatMessage), while others repeat the class name. Renaming an entry changes the name
    ''' tied to that type.
    ''' </summary>
    Public Sub RegisterAllMessages(messageSerializerOptions As MessageSerializerOptions(Of BaseTimingMessage))
        ' Short names such as "sector", "gps", "driver", "result", "loop" and "speed" do not match
        ' their type names, so the type cannot be found by searching for the name.
        messageSerializerOptions.RegisterTypeForAutoSerialization("sector", GetType(AdvSectorTimeLineCrossing))
        messageSerializerOptions.RegisterTypeForAutoSerialization("AdvTrackInformationMessage", GetType(AdvTrackInformationMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("AttackModeMessage", GetType(AttackModeMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("lap", GetType(BasicTimeCrossingMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("BasicTowInformationMessage", GetType(BasicTowInformationMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("gps", GetType(CarGpsPointMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("CarTrackDistanceMessage", GetType(CarTrackDistanceMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("ChampionshipPointsMessage", GetType(ChampionshipPointsMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("ClassInformationMessage", GetType(ClassInformationMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("ClearPitStopFlagMessage", GetType(ClearPitStopFlagMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("CompetitorMessage", GetType(CompetitorMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("driver", GetType(DriverMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("DriverUpdateMessage", GetType(DriverUpdateMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("EventMessage", GetType(EventMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("GeneralRaceControlMessage", GetType(GeneralRaceControlMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("hb", GetType(HeartbeatMessage))
        ' This is the only authentication type registered here, and it uses its full class name as
        ' its key.
        messageSerializerOptions.RegisterTypeForAutoSerialization("BrivoVikJsonAuthenticationMessage", GetType(BrivoVikJsonAuthenticationMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("IndyCarQualifyingMessage", GetType(IndyCarQualifyingMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("InternalHHHeartbeatMessage", GetType(InternalHHHeartbeatMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("JokerMessage", GetType(JokerMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("KilowattMessage", GetType(KilowattMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("LapsLedMessage", GetType(LapsLedMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("result", GetType(LaptimeResultsUpdateMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("loop", GetType(LoopCrossingMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("PitCommitBlendMessage", GetType(PitCommitBlendMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("PitInMessage", GetType(PitInMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("PitOutMessage", GetType(PitOutMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("PushToPassMessage", GetType(PushToPassMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("RawTextMessage", GetType(RawTextMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("ResetMessage", GetType(ResetMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("SafetyCarMessage", GetType(SafetyCarMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("SectorTimeResultsUpdateMessage", GetType(SectorTimeResultsUpdateMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("SessionInfoMessage", GetType(SessionInfoMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("SessionResetUpdateMessage", GetType(SessionResetUpdateMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("SessionResultsUpdateMessage", GetType(SessionResultsUpdateMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("speed", GetType(SpeedTrapCrossingMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("StintTyresMessage", GetType(StintTyresMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("TopSpeedResultsUpdateMessage", GetType(TopSpeedResultsUpdateMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("TrackLimitsWarningMessage", GetType(TrackLimitsWarningMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("DeletedLapMessage", GetType(DeletedLapMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("TrackSectorStatusMessage", GetType(TrackSectorStatusMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("WeatherTSMessage", GetType(WeatherTSMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("PositionUpdateMessage", GetType(PositionUpdateMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("CarStatusUpdateMessage", GetType(CarStatusUpdateMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("SignallingMessage", GetType(SignallingMessage))
        ' The last four entries cover bulk and results-feed types; BulkCarGpsPointMessage has its
        ' own name, separate from the single-point "gps" entry.
        messageSerializerOptions.RegisterTypeForAutoSerialization("BulkTimingMessage", GetType(BulkTimingMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("TimingFeedResultsMessage", GetType(TimingFeedResultsMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("BulkCarGpsPointMessage", GetType(BulkCarGpsPointMessage))
        messageSerializerOptions.RegisterTypeForAutoSerialization("BulkProcessingNotificationMessage", GetType(BulkProcessingNotificationMessage))
    End Sub
End Module
