/*
 * Turns Kafka timing-feed messages into the application's timing messages. Each message is a topic
 * name plus a JSON payload, and it can arrive live, from a text file, or from a database stream.
 * The constructor reads connection and parsing options from a key/value list and fills in
 * defaults. Keys it does not consume go to a double-feed manager. ProcessKafkaMessage sends each
 * payload to a handler for its topic. The handlers share competitor and driver maps, per-session
 * caches, multi-part reinit buffers and a buffer that pairs lap results with lap crossings.
 * Session lists and green flags choose the active session, and switching sessions clears
 * per-session state through ResetSessionVariables.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;
using BeldeVel.Core.NETStandard.Logging;
using NLog;
using BrivoVik.Core.Definitions;
using BrivoVik.Core.Definitions.Communication;
using BrivoVik.Core.Definitions.Communication.Messages;
using BrivoVik.Core.Definitions.Communication.SwissTimingKafka;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.CS.CommunicationInterfaces.MessageParsers;

using Session = BrivoVik.Core.Definitions.Communication.SwissTimingKafka.Session;

/// <summary>
/// The attribute registers the parser under an identifier, a display name and a version, and
/// declares a single end point.
/// </summary>
[TSMessageParser( "{8F5A7D7C-6F8C-4B88-9C7E-7C8B16B5D0C3}", "Swiss Timing Kafka", "2.6.0", NumberOfEndPoints = 1 )]
public class SwissTimingKafkaMessageParser : IKafkaMessageParser, IDatabaseReplayTSMessageParser, ITextReplayTSMessageParser
{
    private static readonly ExtendedLogger Logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();
    /// <summary>
    /// The CA certificate and client keystore are looked up in this folder under the application
    /// base directory when the options give no path for them.
    /// </summary>
    private static readonly string DefaultCertDirectory = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "SwissTimingKafka");

    /// <summary>
    /// Built once in the constructor. Property names match case-insensitively, and enums are read
    /// from camel-case strings or from integers.
    /// </summary>
    private readonly JsonSerializerOptions _jsonOptions;
    /// <summary>
    /// Comes from the "session id" option. A session with this id is started as if it were running,
    /// and it is exempt from the guards that block finished sessions.
    /// </summary>
    private readonly string _forcedSessionId;
    /// <summary>
    /// Keyed by the feed's competitor id. Competitor lists fill it, and result and event handlers
    /// may add empty placeholders that only track the current driver. Every session reset clears
    /// it.
    /// </summary>
    private readonly Dictionary<string, KafkaCompetitor> _competitors = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Keyed by driver id and rebuilt from each competitor list. A driver's Index is its position
    /// in its competitor's driver list.
    /// </summary>
    private readonly Dictionary<string, KafkaDriver> _drivers = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Maps a loop id to its position among the session's loops. BuildTrackInformationMessage fills
    /// it.
    /// </summary>
    private readonly Dictionary<string, int> _loopIndexById = new(StringComparer.OrdinalIgnoreCase);
    private readonly HashSet<string> _classes = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// The series name last sent as an EventMessage. An event message goes out only when the name
    /// changes.
    /// </summary>
    private string _lastEventName = "";
    /// <summary>
    /// Holds the items of a multi-part reinit snapshot until its last part arrives. Keys come from
    /// MakeReinitKey, for example "SessionList:" followed by the meeting id.
    /// </summary>
    private readonly Dictionary<string, List<object>> _reinitBuffers = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Lower-case topic names with a reinit still open. MergeReinit adds and removes them, and
    /// IsTopicReinitComplete reads them.
    /// </summary>
    private readonly HashSet<string> _activeReinitTopics = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// The SessionInfoMessage built for every session seen in a session list. Session resets do not
    /// clear it, so HandleSessionStart can start any session that has been listed before.
    /// </summary>
    private readonly Dictionary<string, SessionInfoMessage> _sessionInfoById = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Sessions whose start has already been emitted, which stops a second start. An IsClear event
    /// list removes its session from this set.
    /// </summary>
    private readonly HashSet<string> _sessionStartEmitted = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Ids of sessions whose last listed state was Finished. HandleSessionStart will not start
    /// these unless the id is the forced session.
    /// </summary>
    private readonly HashSet<string> _finishedSessionIds = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Event ids already handled, per session. Speed, track-limit and invalidation handling also
    /// store keys here with the suffixes "|speed", "|tlw" and "|inv".
    /// </summary>
    private readonly Dictionary<string, HashSet<string>> _processedEventIdsBySession = new(StringComparer.OrdinalIgnoreCase);
    private readonly Dictionary<string, string> _sessionSerieNameById = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// The raw Session object for each listed id. It supplies loops and the UTC offset when a
    /// session is started from an event, and every session reset clears it.
    /// </summary>
    private readonly Dictionary<string, Session> _sessionDataById = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Empty until a session list or a green flag selects a session. Event handling skips events
    /// from every other session.
    /// </summary>
    private string _activeSessionId = "";
    /// <summary>
    /// When true, each competitor result also yields a LaptimeResultsUpdateMessage built from the
    /// feed's lap count.
    /// </summary>
    private bool _useSwissTimingLapNumber = true;
    /// <summary>
    /// Unix seconds at which the active session started, or -1 while unknown. It is used to derive
    /// session time when an event's RaceTime is zero.
    /// </summary>
    private double _sessionStartTimeOfDay = -1;
    /// <summary>
    /// Pairs lap results with lap crossings under MakeLapResultKey(competitor id, race time in ms).
    /// A list value holds results waiting for their crossing. A null value means the crossing came
    /// first and is waiting for its results.
    /// </summary>
    private readonly Dictionary<string, List<BaseTimingMessage>> _lapResultBuffer = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Built from the option keys this class does not consume. It receives loop crossings, and it
    /// adds sectors and speed traps to the track layout.
    /// </summary>
    private readonly BaseDoubleFeedManager _feedManager;
    /// <summary>
    /// The timestamp of the last GPS item per device id. An item that repeats it is dropped.
    /// </summary>
    private readonly Dictionary<int, DateTimeOffset> _lastTrackingItemTimeByDevice = new();
    /// <summary>
    /// The last raw session-list and competitor-list payloads, keyed "activeSessionId|topic" using
    /// the active session when each payload arrived. ResetSessionVariables replays them when that
    /// session becomes active again.
    /// </summary>
    private readonly Dictionary<string, (string Topic, string Payload, DateTime MessageTime)> _lastRawBySessionAndTopic = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// The last raw competitor-list payload, keyed by the SessionId inside the payload.
    /// HandleSessionList re-emits these when a session starts.
    /// </summary>
    private readonly Dictionary<string, (string Payload, DateTime MessageTime)> _lastCompetitorListBySession = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// The class, competitor and driver messages built from each session's latest competitor list.
    /// They are sent when that session starts.
    /// </summary>
    private readonly Dictionary<string, List<BaseTimingMessage>> _entryListBySession = new(StringComparer.OrdinalIgnoreCase);
    private readonly List<MicroSectorDefinition> _microSectorDefinitions = new();
    private bool _useMicroSectorsAsMainSectors = false;
    /// <summary>
    /// Null when the "reset tlw after" option is absent. Each key is a session time in seconds, and
    /// its value turns true once that reset has been emitted.
    /// </summary>
    private Dictionary<double, bool>? _resetTlwElapsedTimes = null;

    /// <summary>
    /// The topics to subscribe to, from the "topics" option or the default list in ParseTopics.
    /// </summary>
    public IReadOnlyList<string> Topics { get; }
    public string KafkaConnectionString { get; }
    public string KafkaConsumerGroup { get; }
    public string KafkaAutoOffsetReset { get; }
    public string KafkaClientId { get; }
    public string KafkaSaslMechanism { get; }
    public string KafkaSaslUsername { get; }
    public string KafkaSaslPassword { get; }
    public string KafkaSslCaLocation { get; }
    public string KafkaSslKeystoreLocation { get; }
    public string KafkaSslKeystorePassword { get; }
    /// <summary>
    /// The topics to read from the earliest offset, which defaults to the competitor lists only.
    /// </summary>
    public IReadOnlyList<string> KafkaSeekEarliestTopics { get; }
    public TimeSpan KafkaCatchUpConsumeTimeout { get; }
    /// <summary>
    /// Stays null unless the "session start time" option parses as a date and time.
    /// </summary>
    public DateTimeOffset? SessionStartTimeOverride { get; }
    public TimeSpan SessionStartLookback { get; }
    public string ForcedSessionId => _forcedSessionId;
    public string ActiveSessionId => _activeSessionId;

    /// <summary>
    /// With null options every setting takes its default, and the feed manager gets an empty option
    /// list.
    /// </summary>
    public SwissTimingKafkaMessageParser()
        : this(null)
    {
    }

    public SwissTimingKafkaMessageParser(BaseCommunicationInterfaceOptions options)
    {
        // Created first so the JSON options are ready before any option handling.
        _jsonOptions = CreateJsonOptions();

        // Empty or whitespace values mean "not configured", and the matching defaults are applied
        // after the loop.
        var connection = "";
        var consumerGroup = "";
        var autoOffsetReset = "";
        var clientId = "";
        var sessionId = "";
        var saslMechanism = "";
        var saslUsername = "";
        var saslPassword = "";
        string? sslCaLocation = "";
        string? sslKeystoreLocation = "";
        var sslKeystorePassword = "";
        var topics = "";
        var seekEarliestTopics = "";
        var sessionStartTime = "";
        // These defaults are 60 minutes of session-start lookback and a 5-second catch-up consume
        // timeout.
        var sessionStartLookbackMinutes = 60.0;
        var catchUpConsumeTimeoutSeconds = 5.0;

        // Collects the raw keys this constructor consumes. They are filtered out before the
        // remaining options go to the feed manager.
        var processedKeys = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        if( options?.AdditionalConnectionInformation != null )
        {
            foreach( var kvp in options.AdditionalConnectionInformation )
            {
                // Keys match after trimming and lower-casing, so " Topics" and "TOPICS" are both
                // read. If two keys map to the same case, the one enumerated last wins, and
                // unknown keys fall through untouched.
                switch( ( kvp.Key ?? "" ).Trim().ToLowerInvariant() )
                {
                    case "connection string":
                        connection = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "topics":
                        topics = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "consumer group":
                        consumerGroup = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "auto offset reset":
                        autoOffsetReset = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "client id":
                        clientId = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "session id":
                        sessionId = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "sasl mechanism":
                        saslMechanism = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "sasl username":
                        saslUsername = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "sasl password":
                        saslPassword = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "ssl ca location":
                        sslCaLocation = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "ssl keystore location":
                        sslKeystoreLocation = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "seek earliest topics":
                        seekEarliestTopics = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "ssl keystore password":
                        sslKeystorePassword = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    // Any value other than "true" in any case turns the lap-number option off. A
                    // null value keeps the default of true.
                    case "use swiss timing lap number":
                        if( kvp.Value != null )
                        {
                            _useSwissTimingLapNumber = kvp.Value.Trim().Equals( "true", StringComparison.OrdinalIgnoreCase );
                        }
                        processedKeys.Add( kvp.Key );
                        break;

                    case "session start time":
                        sessionStartTime = kvp.Value;
                        processedKeys.Add( kvp.Key );
                        break;

                    case "session start lookback":
                        if( kvp.Value != null )
                        {
                            // Read in minutes with the invariant culture. A value that does not
                            // parse, or is negative, leaves the 60-minute default.
                            if( double.TryParse( kvp.Value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out var minutes ) && minutes >= 0 )
                            {
                                sessionStartLookbackMinutes = minutes;
                            }
                        }
                        processedKeys.Add( kvp.Key );
                        break;

                    case "catch up consume timeout":
                        if( kvp.Value != null )
                        {
                            // Read in seconds and must be above zero. For example, "2.5" gives a
                            // 2.5-second timeout and "0" keeps 5.
                            if( double.TryParse( kvp.Value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out var seconds ) && seconds > 0 )
                            {
                                catchUpConsumeTimeoutSeconds = seconds;
                            }
                        }
                        processedKeys.Add( kvp.Key );
                        break;

                    case "micro sectors":
                        // Expected format: "startLine1,endLine1;startLine2,endLine2;..."
                        // e.g. "INT1,INT2;INT2,INT3;INT3,FINISH"
                        // Sector names are auto-generated as MS1, MS2, etc.
                        _microSectorDefinitions.Clear();
                        // The list was cleared just above, so a later "micro sectors" entry
                        // replaces the earlier definitions rather than adding to them.
                        if( kvp.Value != null && !string.IsNullOrWhiteSpace( kvp.Value ) )
                        {
                            var sectorPairs = kvp.Value.Split( ';' );
                            for( var i = 0; i < sectorPairs.Length; i++ )
                            {
                                // Three parts give name, start and end, and two parts give start
                                // and end with the name "MS" plus the entry's position. Any other
                                // part count is skipped, but its position is still used up. For
                                // example, "INT1,INT2;x;INT3,FINISH" yields MS1 and MS3.
                                var parts = sectorPairs[i].Split( ',' );
                                if( parts.Length == 3 )
                                {
                                    _microSectorDefinitions.Add( new MicroSectorDefinition(
                                        parts[0].Trim(), parts[1].Trim(), parts[2].Trim() ) );
                                }
                                else if( parts.Length == 2 )
                                {
                                    _microSectorDefinitions.Add( new MicroSectorDefinition(
                                        "MS" + (i + 1), parts[0].Trim(), parts[1].Trim() ) );
                                }
                            }
                        }
                        processedKeys.Add( kvp.Key );
                        break;

                    case "use micro sectors as main sectors":
                        if( kvp.Value != null )
                        {
                            // This uses the same true-only rule as the lap-number option. While it
                            // is on, micro sectors replace the standard sectors in the track
                            // layout and in the crossings.
                            _useMicroSectorsAsMainSectors = kvp.Value.Trim().Equals( "true", StringComparison.OrdinalIgnoreCase );
                        }
                        processedKeys.Add( kvp.Key );
                        break;

                    case "reset tlw after":
                        // Expected format: "day1_hours/day2_hours" e.g. "24/48"
                        // Each day is a value in hours.
                        _resetTlwElapsedTimes = new Dictionary<double, bool>();
                        if( !string.IsNullOrWhiteSpace( kvp.Value ) )
                        {
                            var resetHours = kvp.Value.Split( '/' );
                            for( var i = 0; i < resetHours.Length; i++ )
                            {
                                // Each hour value becomes a threshold in seconds, so "24/48" gives
                                // 86400 and 172800, both not yet fired. Parts that are invalid or
                                // negative are skipped. An empty value leaves an empty dictionary
                                // rather than null.
                                if( double.TryParse( resetHours[i].Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out var h ) && h >= 0 )
                                {
                                    _resetTlwElapsedTimes[h * 3600] = false;
                                }
                            }
                        }
                        processedKeys.Add( kvp.Key );
                        break;
                }
            }
        }

        // Without a configured CA path, the default is ca.crt in the default certificate folder.
        if( string.IsNullOrWhiteSpace( sslCaLocation ) )
        {
            sslCaLocation = GetDefaultCertPath( "ca.crt" );
        }

        // Without a configured keystore path, the default is client.p12 in the same folder.
        if( string.IsNullOrWhiteSpace( sslKeystoreLocation ) )
        {
            sslKeystoreLocation = GetDefaultCertPath( "client.p12" );
        }

        Topics = ParseTopics( topics );
        // The configured connection string is trimmed. Without one, a fixed endpoint string is
        // used.
        KafkaConnectionString = string.IsNullOrWhiteSpace( connection )
            ? "Endpoint=sb://realtime-hub.example/;SharedAccessKeyName=<shared-access-key-name>;SharedAccessKey=<shared-access-key>"
            : connection.Trim();
        // The default group is a prefix plus a new GUID, so each parser instance forms its own
        // consumer group unless one is configured.
        KafkaConsumerGroup = string.IsNullOrWhiteSpace( consumerGroup ) ? $"beldeVel-{Guid.NewGuid()}" : consumerGroup;
        // Without a setting, consumption starts at the latest offset.
        KafkaAutoOffsetReset = string.IsNullOrWhiteSpace( autoOffsetReset ) ? "latest" : autoOffsetReset;
        // The default client id uses the installation serial, or the machine name when there is no
        // serial.
        KafkaClientId = string.IsNullOrWhiteSpace( clientId )
            ? $"beldeVel-{( string.IsNullOrWhiteSpace( BrivoVikCoreGlobals.InstallationSerial ) ? Environment.MachineName : BrivoVikCoreGlobals.InstallationSerial )}"
            : clientId;
        // Without a setting, the SASL mechanism is SCRAM-SHA-512.
        KafkaSaslMechanism = string.IsNullOrWhiteSpace( saslMechanism ) ? "SCRAM-SHA-512" : saslMechanism;
        KafkaSaslUsername = string.IsNullOrWhiteSpace( saslUsername ) ? "beldeVel" : saslUsername;
        KafkaSaslPassword = string.IsNullOrWhiteSpace( saslPassword ) ? "<sasl-password>" : saslPassword;
        KafkaSslCaLocation = sslCaLocation;
        KafkaSslKeystoreLocation = sslKeystoreLocation;
        KafkaSslKeystorePassword = string.IsNullOrWhiteSpace( sslKeystorePassword ) ? "<keystore-password>" : sslKeystorePassword;
        // Parsed with the same rules as the topics, but with a different default.
        KafkaSeekEarliestTopics = ParseSeekEarliestTopics( seekEarliestTopics );
        KafkaCatchUpConsumeTimeout = TimeSpan.FromSeconds( catchUpConsumeTimeoutSeconds );
        SessionStartLookback = TimeSpan.FromMinutes( sessionStartLookbackMinutes );

        _forcedSessionId = sessionId;

        // Parsed with the invariant culture. Text without an offset is taken as local time, and
        // text that does not parse leaves the override null.
        if( !string.IsNullOrWhiteSpace( sessionStartTime ) && DateTimeOffset.TryParse( sessionStartTime, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out var parsedStartTime ) )
        {
            SessionStartTimeOverride = parsedStartTime;
        }

        // Only keys this constructor did not consume are kept. With null options the result is an
        // empty dictionary.
        var filteredAdditionalConnectionInformation = options?.AdditionalConnectionInformation
            ?.Where( kvp => !processedKeys.Contains( kvp.Key ) )
            .ToDictionary( kvp => kvp.Key, kvp => kvp.Value ) ?? new Dictionary<string, string>();

        // The remaining options are wrapped in a new read-only options object, and the feed
        // manager is initialized with them.
        var modifiedOptions = new BaseCommunicationInterfaceOptions( new System.Collections.ObjectModel.ReadOnlyDictionary<string, string>( filteredAdditionalConnectionInformation ) );
        _feedManager = new BaseDoubleFeedManager();
        _feedManager.Initialize( modifiedOptions, 1 );
    }

    private static string GetDefaultCertPath( string fileName )
    {
        return Path.Combine( DefaultCertDirectory, fileName );
    }

    /// <summary>
    /// Per-competitor state. Bib is the number used in outgoing messages. CurrentDriverId is
    /// compared on each update, so a driver change is emitted only when the driver actually
    /// changes.
    /// </summary>
    private sealed class KafkaCompetitor
    {
        public string Bib { get; set; } = "";
        public int Transponder { get; set; }
        public string CurrentDriverId { get; set; } = "";
        public string ClassId { get; set; } = "";
        public string TeamName { get; set; } = "";
        public string CarType { get; set; } = "";
        public List<string> DriverIds { get; set; } = [];
    }

    /// <summary>
    /// Index is the driver's position within its competitor's list. It stays at -1 unless set.
    /// </summary>
    private sealed class KafkaDriver
    {
        public int Index { get; set; } = -1;
        public string FirstName { get; set; } = "";
        public string LastName { get; set; } = "";
        public string ShortName { get; set; } = "";
    }

    /// <summary>
    /// Represents a user-defined micro-sector built from two existing loops.
    /// The sector spans from SectorStartLine to SectorEndLine.
    /// </summary>
    private sealed class MicroSectorDefinition
    {
        public string SectorName { get; }
        public string SectorStartLine { get; }
        public string SectorEndLine { get; }

        public MicroSectorDefinition( string sectorName, string sectorStartLine, string sectorEndLine )
        {
            SectorName = sectorName;
            SectorStartLine = sectorStartLine;
            SectorEndLine = sectorEndLine;
        }
    }

    /// <summary>
    /// Splits on commas, trims, and drops empty entries. A null or whitespace value gives the nine
    /// default topics. A value such as ",," gives an empty list rather than the defaults.
    /// </summary>
    private static IReadOnlyList<string> ParseTopics( string topicsValue )
    {
        if( string.IsNullOrWhiteSpace( topicsValue ) )
        {
            return
            [
                "SessionLists",
                "SessionResultLists",
                "SessionCompetitorLists",
                "SessionCompetitorResultLists",
                "SessionCompetitorDriverResultLists",
                "EventLists",
                "TrackingItems",
                "Weather",
                "HeartBeats"
            ];
        }

        return topicsValue
            .Split( ',' )
            .Select( x => x.Trim() )
            .Where( x => x.Length > 0 )
            .ToList();
    }

    /// <summary>
    /// Uses the same parsing as ParseTopics. The default is only the competitor-list topic.
    /// </summary>
    private static IReadOnlyList<string> ParseSeekEarliestTopics( string value )
    {
        if( string.IsNullOrWhiteSpace( value ) )
        {
            return ["SessionCompetitorLists"];
        }

        return value
            .Split( ',' )
            .Select( x => x.Trim() )
            .Where( x => x.Length > 0 )
            .ToList();
    }

    /// <summary>
    /// The entry point for every message. A non-empty payload always first yields a RawTextMessage
    /// of "topic|payload", the same format ParseFile and ProcessDatabaseStream split, so recorded
    /// output can be replayed. A blank payload returns an empty array. A topic with no handler
    /// yields only the raw message.
    /// </summary>
    public BaseTimingMessage[] ProcessKafkaMessage( string topic, string payload, DateTime messageTime )
    {
        var retList = new List<BaseTimingMessage>();
        if( string.IsNullOrWhiteSpace( payload ) )
        {
            return retList.ToArray();
        }

        retList.Add( new RawTextMessage( messageTime, topic + "|" + payload ) );

        // Topics are compared trimmed and in lower case, and a null topic becomes empty.
        var topicKey = ( topic ?? "" ).Trim().ToLowerInvariant();
        // Caches the payload under the session that is active when it arrives, not the session
        // named in the payload. ResetSessionVariables replays it when switching to that session.
        if( topicKey == "sessionlists" || topicKey == "sessioncompetitorlists" )
        {
            _lastRawBySessionAndTopic[_activeSessionId + "|" + topicKey] = (topic, payload, messageTime);
        }

        if( topicKey == "sessioncompetitorlists" )
        {
            // The payload is read once here only to key it by the SessionId it contains. A failure
            // here is swallowed, and the full handling below still runs.
            try
            {
                var list = JsonSerializer.Deserialize<SessionCompetitorList>( payload, _jsonOptions );
                if( list != null )
                {
                    _lastCompetitorListBySession[list.SessionId.ToString()] = (payload, messageTime);
                }
            }
            catch
            {
                // Not critical; failed race-start emit won't happen for this session.
            }
        }

        // A throw from deserialization or from a handler is logged. The raw message is still
        // returned, but nothing from the handler that failed.
        try
        {
            switch( topicKey )
            {
                case "sessionlists":
                    {
                        var list = JsonSerializer.Deserialize<SessionList>( payload, _jsonOptions );
                        retList.AddRange( HandleSessionList( list, messageTime ) );
                        break;
                    }
                case "sessionresultlists":
                    {
                        var list = JsonSerializer.Deserialize<SessionResultList>( payload, _jsonOptions );
                        retList.AddRange( HandleSessionResultList( list ) );
                        break;
                    }
                case "sessioncompetitorlists":
                    {
                        var list = JsonSerializer.Deserialize<SessionCompetitorList>( payload, _jsonOptions );
                        retList.AddRange( HandleSessionCompetitorList( list ) );
                        break;
                    }
                case "sessioncompetitorresultlists":
                    {
                        var list = JsonSerializer.Deserialize<SessionCompetitorResultList>( payload, _jsonOptions );
                        retList.AddRange( HandleSessionCompetitorResultList( list ) );
                        break;
                    }
                case "sessioncompetitordriverresultlists":
                    {
                        var list = JsonSerializer.Deserialize<SessionCompetitorDriverResultList>( payload, _jsonOptions );
                        retList.AddRange( HandleSessionCompetitorDriverResultList( list ) );
                        break;
                    }
                case "eventlists":
                    {
                        var list = JsonSerializer.Deserialize<SessionEventList>( payload, _jsonOptions );
                        retList.AddRange( HandleSessionEventList( list ) );
                        break;
                    }
                case "trackingitems":
                    {
                        // HandleTrackingItem parses the payload itself, catches its own parse
                        // errors, and adds a second raw message that holds the bare payload.
                        var list = HandleTrackingItem( payload, messageTime );
                        retList.AddRange( list );
                        break;
                    }
                case "weather":
                    // Weather is parsed only when the payload starts with "{" after leading
                    // whitespace. Anything else is logged and skipped.
                    if( payload.TrimStart().StartsWith( "{" ) )
                    {
                        var weather = JsonSerializer.Deserialize<WeatherData>( payload, _jsonOptions );
                        retList.AddRange( HandleWeatherData( weather ) );
                    }
                    else
                    {
                        Logger.DebugExt( "{C4D5E6F7-8A9B-4C0D-1E2F-3A4B5C6D7E8F}", "Kafka weather payload is not JSON, skipping: " + payload );
                    }
                    break;
                case "heartbeats":
                    // Heartbeats are only logged and add no timing messages.
                    Logger.DebugExt( "{B2E4F1A3-3C7D-4E9B-A1F2-5D6E8C0B9A4F}", "Kafka HeartBeat received" );
                    break;
                default:
                    break;
            }
        }
        catch( Exception exc )
        {
            Logger.Error( exc, "{9F2534D1-87FE-4D9C-9F92-0B7E02E72D1F}", "Error parsing SwissTiming Kafka message on topic " + topicKey );
        }

        return retList.ToArray();
    }

    private static JsonSerializerOptions CreateJsonOptions()
    {
        // Reused for every payload. Enum values are read as camel-case names or as plain integers.
        return new JsonSerializerOptions
        {
            PropertyNameCaseInsensitive = true,
            Converters =
            {
                new JsonStringEnumConverter( JsonNamingPolicy.CamelCase, allowIntegerValues: true )
            }
        };
    }

    public BaseTimingMessage[] GetInitializationMessages()
    {
        // The parser sends nothing at startup. Session and competitor data arrive through the
        // topics.
        return [];
    }

    /// <summary>
    /// Returns the index of the first message that shows on-track timing: a lap crossing, a sector
    /// crossing with positive session time, or a speed-trap crossing. If there is none, it returns
    /// Count, which skips the whole list.
    /// </summary>
    public int FastForwardToBeginningOfSession( List<BaseTimingMessage> completeMessageList )
    {
        for( var i = 0; i < completeMessageList.Count; i++ )
        {
            if( completeMessageList[i] is BasicTimeCrossingMessage )
            {
                return i;
            }

            if( completeMessageList[i] is AdvSectorTimeLineCrossing adv && adv.SessionTime > 0 )
            {
                return i;
            }

            if( completeMessageList[i] is SpeedTrapCrossingMessage )
            {
                return i;
            }
        }

        return completeMessageList.Count;
    }

    public BaseTimingMessage[] ParseFile( string aFilePath )
    {
        var retList = new List<BaseTimingMessage>();
        // Clears all per-session state with no active session. That reset also replays payloads
        // cached under the empty session key.
        ResetSessionVariables( "" );

        var lines = File.ReadAllLines( aFilePath );
        foreach( var line in lines )
        {
            // Each line splits at its first '|', so the payload may contain more '|' characters.
            // Lines without one are ignored. The message time is the current UTC time, not the
            // recorded time.
            var splitIndex = line.IndexOf( '|' );
            if( splitIndex >= 0 )
            {
                var topic = line.Substring( 0, splitIndex );
                var payload = line.Substring( splitIndex + 1 );
                retList.AddRange( ProcessKafkaMessage( topic, payload, DateTime.UtcNow ) );
            }
        }

        return retList.ToArray();
    }

    /// <summary>
    /// Takes one stored record in the same "topic|payload" form. A blank record, or one without
    /// '|', gives an empty array.
    /// </summary>
    public BaseTimingMessage[] ProcessDatabaseStream( string streamData, string socketID )
    {
        if( string.IsNullOrWhiteSpace( streamData ) )
        {
            return [];
        }

        var splitIndex = streamData.IndexOf( '|' );
        if( splitIndex < 0 )
        {
            return [];
        }

        var topic = streamData.Substring( 0, splitIndex );
        var payload = streamData.Substring( splitIndex + 1 );
        return ProcessKafkaMessage( topic, payload, DateTime.UtcNow );
    }

    /// <summary>
    /// True when no multi-part reinit is open for the topic. MergeReinit records lower-case names
    /// such as "sessioncompetitorlists", so the input is trimmed and lower-cased before the check.
    /// </summary>
    public bool IsTopicReinitComplete( string topic )
    {
        return !_activeReinitTopics.Contains( ( topic ?? "" ).Trim().ToLowerInvariant() );
    }

    private List<BaseTimingMessage> HandleSessionList( SessionList list, DateTime messageTime )
    {
        var retList = new List<BaseTimingMessage>();
        if( list == null )
        {
            return retList;
        }

        // Returns null while a multi-part reinit is still incomplete, so nothing is emitted until
        // its last part arrives. Lists without reinit information pass straight through.
        var items = MergeReinit( MakeReinitKey("SessionList", list.MeetingId.ToString()), list.Reinit, list.Items, "sessionlists" );
        if( items == null )
        {
            return retList;
        }

        // Check whether existing parsed sessions are available; if not, defer starting the scheduled fallback.
        var hasRunningSessions = items.Any( s => s != null && !s.IsDelete && !string.IsNullOrWhiteSpace( s.Id )
            && (s.State == Session.SessionState.Running || (!string.IsNullOrWhiteSpace( _forcedSessionId ) && string.Equals( s.Id, _forcedSessionId, StringComparison.OrdinalIgnoreCase ))) );

        // Pre-mark any Finished sessions as already emitted so that we never trigger
        // a session reset for a session that has already ended when the topic is replayed.
        if( hasRunningSessions )
        {
            // The forced session is left out, so it can still be started even when the feed lists
            // it as finished.
            foreach( var s in items )
            {
                if( s != null && !s.IsDelete && !string.IsNullOrWhiteSpace( s.Id )
                    && s.State == Session.SessionState.Finished
                    && !string.Equals( s.Id, _forcedSessionId, StringComparison.OrdinalIgnoreCase ) )
                {
                    _sessionStartEmitted.Add( s.Id );
                }
            }
        }

        // A fallback is looked for only when no session is running and none matches the forced id.
        var fallbackSession = hasRunningSessions ? null : SelectScheduledFallbackSession( items );

        // Every listed, non-deleted session gets its SessionInfoMessage cached. A message is
        // emitted only for the one session that is started.
        foreach( var session in items )
        {
            if( session == null || session.IsDelete )
            {
                continue;
            }

            var sessionType = MapSessionType( session.Type );
            // A zero estimated duration means unknown and becomes null. Otherwise the duration is
            // in seconds, for example 45 minutes gives 2700.
            var estimatedDuration = session.EstimatedDuration != TimeSpan.Zero ?
                (double?)session.EstimatedDuration.TotalSeconds :
                null;
            var numLaps = session.NumLaps;
            var raceLengthMode = MapRaceLengthMode( session );

            // The UTC offset is taken in hours from the estimated start time, so a +02:00 start
            // gives 2.
            var sessionInfo = new SessionInfoMessage(
                session.Id,
                session.Name,
                sessionType,
                this,
                messageTime,
                numLaps,
                estimatedDuration,
                raceLengthMode )
            {
                UTCOffset = session.EstimatedStartTime.Offset.TotalHours
            };

            if( !string.IsNullOrWhiteSpace( session.Id ) )
            {
                _sessionInfoById[session.Id] = sessionInfo;
                _sessionDataById[session.Id] = session;
                // Finished state is tracked in both directions. A session listed again in another
                // state leaves the finished set.
                if( session.State == Session.SessionState.Finished )
                {
                    _finishedSessionIds.Add( session.Id );
                }
                else
                {
                    _finishedSessionIds.Remove( session.Id );
                }
                if( !string.IsNullOrWhiteSpace( session.SerieName ) )
                {
                    _sessionSerieNameById[session.Id] = session.SerieName;
                }
            }

            var hasForcedSessionMatch = !string.IsNullOrWhiteSpace( _forcedSessionId ) &&
                string.Equals( session.Id, _forcedSessionId, StringComparison.OrdinalIgnoreCase );

            // The fallback is used only while no session is active yet, so a later list cannot
            // switch away from a session chosen this way.
            var isFallbackScheduledSession = !hasRunningSessions && string.IsNullOrWhiteSpace( _activeSessionId ) &&
                                            fallbackSession != null && session.Id == fallbackSession.Id;

            // A session is started if it is running, forced, or the fallback, and has not been
            // started before. The start-emitted set keeps each session from starting twice unless
            // an IsClear event list removes it.
            if( ( session.State == Session.SessionState.Running || hasForcedSessionMatch || isFallbackScheduledSession ) &&
                !_sessionStartEmitted.Contains( session.Id ) )
            {
                if( _activeSessionId != session.Id )
                {
                    // Flush any incomplete event buffer for the previous session before resetting,
                    // so we don't lose the running→finished state that may still be partially buffered.
                    if( !string.IsNullOrWhiteSpace( _activeSessionId ) &&
                        Guid.TryParse( _activeSessionId, out var prevId ) )
                    {
                        // Collects whatever events are still buffered for the outgoing session and
                        // processes them before the reset clears its state.
                        var prevEvents = FlushReinitBuffer<SessionEvent>(
                            MakeReinitKey( "SessionEventList", _activeSessionId ) );
                        if( prevEvents != null )
                        {
                            retList.AddRange( HandleSessionEventList( new SessionEventList { SessionId = prevId, Items = prevEvents } ) );
                        }
                    }
                    // Clears per-session state and returns any raw payloads cached for the new
                    // session, which go out before its session info.
                    retList.AddRange( ResetSessionVariables( session.Id ) );
                }

                // The event name is sent only when the series name differs from the last one sent.
                // It carries the local clock time.
                if( !string.IsNullOrWhiteSpace( session.SerieName ) && session.SerieName != _lastEventName )
                {
                    _lastEventName = session.SerieName;
                    retList.Add( new EventMessage( _lastEventName, DateTime.Now ) );
                }

                // The messages go out in this order: reset replays, event name, session info, raw
                // competitor lists, classes, track layout, then the cached entry list.
                _sessionStartEmitted.Add( session.Id );
                retList.Add( sessionInfo );

                // Re-emit the raw competitor lists of all sessions with a known entry list
                foreach( var entry in _entryListBySession )
                {
                    // Replays the raw competitor-list payload of every session that has a built
                    // entry list, not only the new session. Each keeps its original message time.
                    if( _lastCompetitorListBySession.TryGetValue( entry.Key, out var lastCompetitorList ) )
                    {
                        retList.Add( new RawTextMessage( lastCompetitorList.MessageTime, "SessionCompetitorLists|" + lastCompetitorList.Payload ) );
                    }
                }

                // Class names from the session definition serve as both arguments, and null
                // classes are skipped.
                if( session.Classes != null )
                {
                    foreach( var c in session.Classes )
                    {
                        if( c == null )
                        {
                            continue;
                        }
                        retList.Add( new ClassInformationMessage( c.Name, c.Name ) );
                    }
                }

                // Null when the session has no loops, in which case no track layout is sent.
                var trackInfo = BuildTrackInformationMessage( session );
                if( trackInfo != null )
                {
                    retList.Add( trackInfo );
                }
                // The new session's cached entry list is sent last, and only when it holds
                // messages.
                if( _entryListBySession.TryGetValue( session.Id, out var entryList ) && entryList.Count > 0 )
                {
                    retList.AddRange( entryList );
                }
            }
        }

        return retList;
    }

    /// <summary>
    /// Picks the listed session with the latest estimated start that is set and not in the future,
    /// whatever its state. If none qualifies, it takes the last finished session in list order, and
    /// otherwise null. For example, at 10:00 with starts at 08:00, 09:30 and 11:00, it picks 09:30.
    /// </summary>
    private static Session SelectScheduledFallbackSession( List<Session> items )
    {
        var now = DateTimeOffset.UtcNow;
        Session best = null;
        Session latestFinished = null;

        foreach( var session in items )
        {
            if( session == null || session.IsDelete || string.IsNullOrWhiteSpace( session.Id ) )
            {
                continue;
            }

            // Track latest finished session as last-resort fallback (e.g. replay of a completed session)
            if( session.State == Session.SessionState.Finished )
            {
                latestFinished = session;
            }

            if( session.EstimatedStartTime != default && session.EstimatedStartTime <= now )
            {
                if( best == null || session.EstimatedStartTime > best.EstimatedStartTime )
                {
                    best = session;
                }
            }
        }

        return best ?? latestFinished;
    }

    /// <summary>
    /// Only runs the result list through the reinit buffer, so its topic's reinit state is tracked.
    /// No messages are produced from it.
    /// </summary>
    private List<BaseTimingMessage> HandleSessionResultList( SessionResultList list )
    {
        var retList = new List<BaseTimingMessage>();
        if( list == null )
        {
            return retList;
        }

        MergeReinit( MakeReinitKey("SessionResultList", list.SessionId.ToString()), list.Reinit, list.Items, "sessionresultlists" );

        return retList;
    }

    private List<BaseTimingMessage> HandleSessionCompetitorList( SessionCompetitorList list )
    {
        var retList = new List<BaseTimingMessage>();
        if( list == null )
        {
            return retList;
        }

        if( list.Reinit != null )
        {
            Logger.DebugExt( "{B3A1D2E4-7F6C-4E9A-B2D1-8C0F5E3A2B1D}", $"SessionCompetitorList reinit part {list.Reinit.ReinitPartNumber}/{list.Reinit.ReinitPartsCount}, items={list.Items?.Count}" );
        }

        var sessionKey = list.SessionId.ToString();
        // While a multi-part reinit is incomplete, the result is null and nothing is built or
        // cached.
        var items = MergeReinit( MakeReinitKey("SessionCompetitorList", sessionKey), list.Reinit, list.Items, "sessioncompetitorlists" );
        if( items == null )
        {
            return retList;
        }

        var sessionMessages = new List<BaseTimingMessage>();
        var seenClasses = new HashSet<string>( StringComparer.OrdinalIgnoreCase );
        foreach( var competitor in items )
        {
            if( competitor == null )
            {
                continue;
            }

            // Competitors of type Blue are left out of the entry list and the competitor map.
            if( competitor.Type == SessionCompetitor.CompetitorType.Blue )
            {
                continue;
            }

            // Deleted competitors leave the map and get no messages.
            if( competitor.IsDelete )
            {
                _competitors.Remove( competitor.Id );
                continue;
            }

            var bib = competitor.Bib;
            var transponder = 0;
            // A DeviceId that does not parse as an integer leaves the transponder at 0.
            if( !string.IsNullOrWhiteSpace( competitor.DeviceId ) )
            {
                int.TryParse( competitor.DeviceId, out transponder );
            }
            // Only the first class counts, and a competitor without one is put in class "PRO".
            var classId = competitor.Classes != null && competitor.Classes.Length > 0 ? competitor.Classes[0] : "";
            var teamName = competitor.Team?.Name ?? "";
            var carType = competitor.Car?.Type ?? "";
            var normalizedClass = string.IsNullOrWhiteSpace( classId ) ? "PRO" : classId;

            if( !string.IsNullOrWhiteSpace( competitor.Id ) )
            {
                // An existing entry is updated in place, so a current driver recorded earlier by
                // results or events is kept.
                if( !_competitors.TryGetValue( competitor.Id, out var info ) )
                {
                    info = new KafkaCompetitor();
                    _competitors[competitor.Id] = info;
                }

                info.Bib = bib;
                info.Transponder = transponder;
                info.ClassId = normalizedClass;
                info.TeamName = teamName;
                info.CarType = carType;
                info.DriverIds = competitor.Drivers?
                    .Where(d => d != null && !string.IsNullOrWhiteSpace(d.Id))
                    .Select(d => d.Id)
                    .ToList() ?? new List<string>();
            }

            if( competitor.Drivers != null )
            {
                // Null drivers are skipped without using a position, while drivers without an id
                // still use one. For A, null, B, the indexes are 0 for A and 1 for B.
                var driverIndex = 0;
                foreach( var driver in competitor.Drivers )
                {
                    if( driver == null )
                    {
                        continue;
                    }

                    if( !string.IsNullOrWhiteSpace( driver.Id ) )
                    {
                        _drivers[driver.Id] = new KafkaDriver
                        {
                            Index = driverIndex,
                            FirstName = driver.FirstName ?? "",
                            LastName = driver.LastName ?? "",
                            ShortName = driver.ShortName ?? ""
                        };
                    }
                    driverIndex++;
                }
            }

            // Each class gets one ClassInformationMessage per list, placed before the first
            // competitor in that class.
            if( seenClasses.Add( normalizedClass ) )
            {
                sessionMessages.Add( new ClassInformationMessage( normalizedClass, normalizedClass ) );
            }

            // The bib is passed as both of the first two arguments, and the fourth is 0.
            sessionMessages.Add( new CompetitorMessage(
                bib,
                bib,
                transponder,
                0,
                normalizedClass,
                teamName,
                carType ) );

            if( competitor.Drivers != null )
            {
                string currentDriverName = null;
                // The current driver is matched by full name against the stored current driver id.
                // When no current driver is known, the first listed driver is flagged. When one is
                // known but matches no name, no driver is flagged.
                if( !string.IsNullOrWhiteSpace( competitor.Id ) && _competitors.TryGetValue( competitor.Id, out var info ) &&
                    !string.IsNullOrWhiteSpace( info.CurrentDriverId ) && _drivers.TryGetValue( info.CurrentDriverId, out var d ) )
                {
                    currentDriverName = (d.FirstName + " " + d.LastName).Trim();
                }

                var idx = 0;
                foreach( var driverAssignment in competitor.Drivers )
                {
                    if( driverAssignment == null )
                    {
                        continue;
                    }

                    var driverName = ( driverAssignment.FirstName + " " + driverAssignment.LastName ).Trim();
                    var isCurrent = currentDriverName != null ? string.Equals( driverName, currentDriverName, StringComparison.OrdinalIgnoreCase ) : idx == 0;
                    sessionMessages.Add( new DriverMessage(
                        "",
                        driverName,
                        bib,
                        isCurrent,
                        driverAssignment.ShortName ?? "" ) );
                    idx++;
                }
            }
        }

        // A list that produces no messages keeps the previously cached entry list for that
        // session.
        if( sessionMessages.Count > 0 )
        {
            _entryListBySession[sessionKey] = sessionMessages;
        }

        // Messages go out immediately only for the active session. Other sessions' entry lists
        // wait until their start.
        if( string.Equals( sessionKey, _activeSessionId, StringComparison.OrdinalIgnoreCase ) )
        {
            retList.AddRange( sessionMessages );
        }

        return retList;
    }

    private List<BaseTimingMessage> HandleSessionCompetitorResultList( SessionCompetitorResultList list )
    {
        var retList = new List<BaseTimingMessage>();
        if( list == null )
        {
            return retList;
        }

        var items = MergeReinit( MakeReinitKey("SessionCompetitorResultList", list.SessionId.ToString()), list.Reinit, list.Items, "sessioncompetitorresultlists" );
        if( items == null )
        {
            return retList;
        }

        foreach( var result in items )
        {
            if( result == null || result.IsDelete )
            {
                continue;
            }

            var competitorId = result.CompetitorId;
            // Messages use the bib when the competitor is known, and otherwise the raw competitor
            // id.
            var competitorNumber = string.IsNullOrWhiteSpace( competitorId ) ? "" : GetCompetitorNumber( competitorId );

            if( result.IsRetired )
            {
                // A retired status is emitted every time a result arrives with IsRetired set.
                retList.Add( new BrivoVik.Core.Definitions.Communication.Implementation.Messages.CarStatusUpdateMessage( competitorNumber, eCarStatus.Retired ) );
            }

            // CurrentCompetitorDriverId is per-result; process it
            if( !string.IsNullOrWhiteSpace( result.CurrentCompetitorDriverId ) )
            {
                // Unknown competitors get an empty placeholder entry. From then on
                // GetCompetitorNumber returns its empty bib, not the raw id.
                if( !_competitors.TryGetValue( competitorId, out var info ) )
                {
                    info = new KafkaCompetitor();
                    _competitors[competitorId] = info;
                }

                // A driver change is emitted only when the id differs and the driver appears in
                // the current driver map.
                if( info.CurrentDriverId != result.CurrentCompetitorDriverId && _drivers.TryGetValue( result.CurrentCompetitorDriverId, out var driver ) )
                {
                    info.CurrentDriverId = result.CurrentCompetitorDriverId;
                    retList.Add( new DriverUpdateMessage( competitorNumber, driver.Index, driver.FirstName + " " + driver.LastName ) );
                }
            }

            var lapMessages = new List<BaseTimingMessage>();
            if( _useSwissTimingLapNumber )
            {
                // A missing lap count becomes 0, missing times become -1 through ToSeconds, and a
                // missing fastest-lap number becomes -1.
                lapMessages.Add( new LaptimeResultsUpdateMessage(
                    competitorNumber,
                    result.LapsCompleted ?? 0,
                    ToSeconds( result.LastLapTime ),
                    -1.0,
                    result.FastestLapTimeLap ?? -1,
                    ToSeconds( result.TotalRaceTime ) ) );
            }

            // Rank, fastest lap, gap and diff stay null when absent, so a missing value is never
            // sent as a number.
            lapMessages.Add( new BrivoVik.Core.Definitions.Communication.Implementation.Messages.TimingFeedResultsMessage(
                competitorNumber,
                result.Rank ?? null,
                null,
                result.FastestLap.HasValue ? ToSeconds( result.FastestLap ) : null,
                result.Gap.HasValue ? ToSeconds( result.Gap ) : null,
                result.Diff.HasValue ? ToSeconds( result.Diff ) : null ) );

            // Buffer lap messages if no matching crossing exists yet
            if( result.TotalRaceTime.HasValue )
            {
                // Race time is truncated to whole milliseconds, the same way the lap-crossing side
                // builds its key. For example, competitor "c1" at 83.4567 s gives
                // "lapresult:c1|83456".
                var raceTimeMs = (long)result.TotalRaceTime.Value.TotalMilliseconds;
                var key = MakeLapResultKey( result.CompetitorId, raceTimeMs );
                // The crossing leaves a null entry under the key, so finding any entry means the
                // crossing has arrived. The results then go out at once and the pair is closed.
                if( _lapResultBuffer.ContainsKey( key ) )
                {
                    // Crossing already arrived — emit results immediately and remove buffered crossing
                    retList.AddRange( lapMessages );
                    _lapResultBuffer.Remove( key );
                }
                else
                {
                    // No crossing yet — buffer the results until the crossing arrives
                    _lapResultBuffer[key] = lapMessages;
                }
            }
            else
            {
                // No race time — can't buffer, emit immediately
                retList.AddRange( lapMessages );
            }
        }

        return retList;
    }

    /// <summary>
    /// Per-driver results only pass through the reinit buffer. No messages are produced from them.
    /// </summary>
    private List<BaseTimingMessage> HandleSessionCompetitorDriverResultList( SessionCompetitorDriverResultList list )
    {
        var retList = new List<BaseTimingMessage>();
        if( list == null )
        {
            return retList;
        }

        // Note: Per-driver results (Diff, LapsCompleted) lack the TotalRaceTime/LoopId context
        // needed for hybrid crossing. Competitor-level CompetitorResultList entries provide
        // the authoritative crossing data.
        MergeReinit( MakeReinitKey("SessionCompetitorDriverResultList", list.SessionId.ToString()), list.Reinit, list.Items, "sessioncompetitordriverresultlists" );

        return retList;
    }

    private List<BaseTimingMessage> HandleSessionEventList( SessionEventList list )
    {
        var retList = new List<BaseTimingMessage>();
        if( list == null )
        {
            return retList;
        }

        // A clear forgets the session's start and its processed event ids and drops its event
        // buffer, so a later green flag can start the session again. A clear itself yields no
        // messages.
        if( list.IsClear )
        {
            var clearSessionId = list.SessionId.ToString();
            Logger.DebugExt( "{C6F8C7B6-6E4E-4F61-90D2-73AE8C8131E2}", $"Kafka SessionEventList IsClear for session {clearSessionId}" );
            _sessionStartEmitted.Remove( clearSessionId );
            _processedEventIdsBySession.Remove( clearSessionId );
            var clearKey = MakeReinitKey("SessionEventList", clearSessionId);
            _reinitBuffers.Remove( clearKey );
            return retList;
        }

        if( list.Reinit != null )
        {
            Logger.DebugExt( "{A1C2D3E4-5F6B-7A8C-9D0E-1F2A3B4C5D6E}", $"SessionEventList reinit part {list.Reinit.ReinitPartNumber}/{list.Reinit.ReinitPartsCount}, items={list.Items?.Count}" );
        }

        // Both branches give the items exactly as received. MergeReinit returns them directly when
        // Reinit is null, and reinit parts skip buffering, so each part is processed as it
        // arrives.
        var items = list.Reinit == null
            ? MergeReinit( MakeReinitKey("SessionEventList", list.SessionId.ToString()), null, list.Items )
            : list.Items;
        if( items == null )
        {
            return retList;
        }

        var sessionId = list.SessionId.ToString();
        // The set of seen ids for a session is created on first use and persists across session
        // resets.
        if( !_processedEventIdsBySession.TryGetValue( sessionId, out var seenEventIds ) )
        {
            seenEventIds = new HashSet<string>( StringComparer.OrdinalIgnoreCase );
            _processedEventIdsBySession[sessionId] = seenEventIds;
        }
        // The session length comes from the cached session info and is -1 when unknown.
        var sessionLengthSeconds = _sessionInfoById.TryGetValue( sessionId, out var si ) && si.SessionLength.HasValue ? si.SessionLength.Value : -1.0;
        foreach( var ev in items )
        {
            if( ev == null || ev.Disabled )
            {
                continue;
            }

            // An event without an id is never treated as a duplicate. An event whose id was seen
            // before is one.
            var isDuplicateEvent = !string.IsNullOrWhiteSpace( ev.Id ) && !seenEventIds.Add( ev.Id );

            // Duplicates are kept only when they carry an invalidation, track-limit or speed part.
            // Each of those is handled once through its own suffixed key further down.
            if( isDuplicateEvent && ev.InvalidationDetail == null && ev.TrackLimitDetail == null && ev.Speed == null )
            {
                continue;  // skip duplicates except for these event types
            }

            // Time of day is in Unix seconds with millisecond precision.
            var timeOfDay = ev.RealTime.ToUnixTimeMilliseconds() / 1000.0;
            var sessionTime = ev.RaceTime.TotalSeconds;

            // Fallback: compute session time from RealTime when RaceTime is zero
            // (e.g. session start event where the backend did not set RaceTime = TimeSpan.Zero)
            if( ev.RaceTime == TimeSpan.Zero && _sessionStartTimeOfDay >= 0 && timeOfDay > _sessionStartTimeOfDay )
            {
                sessionTime = timeOfDay - _sessionStartTimeOfDay;
            }

            // Guard against corrupted RaceTime values (e.g. Int64.MinValue/TimeSpan.MinValue)
            // which produce doubles beyond ±~285,616 years and overflow Unix ms conversion.
            if( sessionTime > 90000 ) // ~25 hours
            {
                continue;
            }

            // Returns -1 when the length is unknown or the session time is not positive, and
            // otherwise the seconds left, never below 0. For example, a length of 3600 at 1200 s
            // gives 2400.
            var remainingLaps = sessionLengthSeconds < 0 || sessionTime <= 0 ? -1.0 : Math.Max( 0, sessionLengthSeconds - sessionTime );

            // Detect session start from race start flag (SessionFlag with Type == 3 and Flag == 1)
            if( ev.Flag != null && ev.Flag.Type == SessionEvent.FlagTrackElementType.Competitor && ev.Flag.Flag == SessionEvent.FlagType.Green )
            {
                // Derive session time of day from the start timestamp if not set earlier
                if( sessionId == _activeSessionId && _sessionStartTimeOfDay < 0 )
                {
                    // The session's start is real time minus race time. For example, RealTime
                    // 14:05:00 with RaceTime 5:00 gives 14:00:00. This runs only for the active
                    // session while its start is unknown.
                    var startOfDay = ev.RaceTime != TimeSpan.Zero
                        ? ev.RealTime.Subtract( ev.RaceTime )
                        : ev.RealTime;
                    _sessionStartTimeOfDay = startOfDay.ToUnixTimeMilliseconds() / 1000.0;
                }

                // This runs before the active-session check below. A green flag for another
                // session can therefore make it active, and its events are then processed.
                HandleSessionStart( sessionId, ev, retList );
            }

            // The green-flag start check above is the only part of an event from a non-active
            // session that runs.
            if( sessionId != _activeSessionId )
            {
                // Event belongs to a session that is not yet (or no longer) active — skip it.
                continue;
            }

            // The raw competitor id keys the internal maps and the lap-result buffer. The
            // bib-based number is used in outgoing messages.
            var carNumber = ev.Competitor?.SessionCompetitorId ?? "";
            var competitorNumber = string.IsNullOrWhiteSpace( carNumber ) ? "" : GetCompetitorNumber( carNumber );
            if( !isDuplicateEvent )
            {
                // Every new event checks whether its session time has passed a track-limit reset
                // threshold.
                CheckResetTlw( sessionTime, retList );

                if( ev.Flag != null && ev.Flag.Type == SessionEvent.FlagTrackElementType.Competitor )
                {
                    // A flag on the competitor element type is the overall track status. It gives
                    // a heartbeat with the mapped status and, for known flags, a race-control
                    // text.
                    retList.Add( new HeartbeatMessage( MapTrackStatus( ev.Flag.Flag ), -1, remainingLaps, sessionTime, timeOfDay ) );
                    var statusReason = GetTrackStatusRaceControlMessage( ev.Flag.Flag );
                    if( statusReason != null )
                    {
                        retList.Add( new GeneralRaceControlMessage( statusReason, sessionTime, timeOfDay ) );
                    }
                }
                else if( ev.Flag != null )
                {
                    // Local flags (Sector, Turn, Track/MP)
                    var statusReason = GetLocalTrackStatusRaceControlMessage( ev.Flag );
                    // Flags on other element types produce only a race-control text, and only when
                    // GetLocalTrackStatusRaceControlMessage maps the flag and its element type.
                    if( statusReason != null )
                    {
                        retList.Add( new GeneralRaceControlMessage( statusReason, sessionTime, timeOfDay ) );
                    }
                }

                if( ev.Competitor != null && !string.IsNullOrWhiteSpace( ev.Competitor.SessionCompetitorDriverId ) )
                {
                    var driverId = ev.Competitor.SessionCompetitorDriverId;
                    // Unknown competitors get a placeholder entry so the current driver can be
                    // tracked. A DriverMessage goes out only when the driver changes and is known.
                    if( !_competitors.TryGetValue( carNumber, out var info ) )
                    {
                        info = new KafkaCompetitor();
                        _competitors[carNumber] = info;
                    }

                    if( info.CurrentDriverId != driverId && _drivers.TryGetValue( driverId, out var driver ) )
                    {
                        info.CurrentDriverId = driverId;
                        retList.Add( new DriverMessage( "", ( driver.FirstName + " " + driver.LastName ).Trim(), competitorNumber, true ) );
                    }
                }

                if( ev.Passing != null && !string.IsNullOrWhiteSpace( ev.Passing.LoopId ) )
                {
                    // In micro-sector mode, each definition that ends at this loop gives a
                    // crossing with no sector time. It is marked as the lap's last sector when it
                    // is the last definition.
                    if( _useMicroSectorsAsMainSectors && _microSectorDefinitions.Count > 0 )
                    {
                        // Emit MS-N sector messages for matching sector boundaries
                        foreach( var ms in _microSectorDefinitions.Where(
                            x => string.Equals( x.SectorEndLine, ev.Passing.LoopId, StringComparison.OrdinalIgnoreCase ) ) )
                        {
                            retList.Add( new AdvSectorTimeLineCrossing(
                                competitorNumber,
                                ms.SectorEndLine,
                                timeOfDay,
                                -1.0,
                                ms == _microSectorDefinitions.Last(),
                                sessionTime,
                                false ) );
                        }
                    }
                    else if( !_useMicroSectorsAsMainSectors && ev.Competitor != null )
                    {
                        // Sector completed via standard INT → FINISH ignore if we're using microSectors!
                        if( string.Equals( ev.Passing.LoopId, "FINISH", StringComparison.OrdinalIgnoreCase ) ||
                            string.Equals( ev.Passing.LoopId, "PITFINISH", StringComparison.OrdinalIgnoreCase ) )
                        {
                            // At FINISH or PITFINISH without a sector time, a FINISH crossing goes
                            // out here with time -1. When a sector time is present, the sector
                            // block below sends the crossing instead.
                            if( ev.Sector == null || ev.Sector.Time == null )
                            {
                                retList.Add( new AdvSectorTimeLineCrossing(
                                    competitorNumber, "FINISH", timeOfDay, -1, false, sessionTime, false ) );
                            }
                        }
                    }

                    // Every passing also yields a plain loop crossing and a heartbeat, and the
                    // passing is handed to the feed manager.
                    retList.Add( new LoopCrossingMessage( competitorNumber, ev.Passing.LoopId, timeOfDay, sessionTime, false ) );
                    retList.Add( new HeartbeatMessage( eTrackStatus.NoChange, -1, remainingLaps, sessionTime, timeOfDay ) );
                    retList.AddRange( _feedManager.ProcessExternalLoopCrossing( competitorNumber, ev.Passing.LoopId, 0, sessionTime ) );
                }

                if( ev.PitStop != null && ev.Competitor != null )
                {
                    if( ev.PitStop.Type == SessionEvent.PitStopType.Enter )
                    {
                        // Pit entry yields a loop crossing named "PitIn", a PitInMessage, and a
                        // feed-manager crossing.
                        retList.Add( new LoopCrossingMessage( competitorNumber, "PitIn", timeOfDay, sessionTime, false ) );
                        retList.Add( new PitInMessage( competitorNumber, sessionTime, timeOfDay ) );
                        retList.AddRange( _feedManager.ProcessExternalLoopCrossing( competitorNumber, "PitIn", 0, sessionTime ) );
                    }
                    else if( ev.PitStop.Type == SessionEvent.PitStopType.Exit )
                    {
                        // Pit exit yields the same three messages for "PitOut", with -1 passed to
                        // the PitOutMessage.
                        retList.Add( new LoopCrossingMessage( competitorNumber, "PitOut", timeOfDay, sessionTime, false ) );
                        retList.Add( new PitOutMessage( competitorNumber, sessionTime, -1, timeOfDay ) );
                        retList.AddRange( _feedManager.ProcessExternalLoopCrossing( competitorNumber, "PitOut", 0, sessionTime ) );
                    }
                }

                if( ev.Sector != null && ev.Competitor != null )
                {
                    if( ev.Sector.Time.HasValue )
                    {
                        // Sector indexes start at 0, so Idx 2 gives "S3". In micro-sector mode the
                        // S name is always used. It matches the end-line names
                        // BuildTrackInformationMessage gives the standard sectors there.
                        var endLineName = !_useMicroSectorsAsMainSectors
                            ? ( ev.Passing?.LoopId ?? $"S{ev.Sector.Idx + 1}" )
                            : $"S{ev.Sector.Idx + 1}";
                        // Normalize PITFINISH → FINISH so race control works correctly
                        if( string.Equals( endLineName, "PITFINISH", StringComparison.OrdinalIgnoreCase ) )
                            endLineName = "FINISH";
                        // Carries the sector time in seconds and marks the crossing as timed.
                        retList.Add( new AdvSectorTimeLineCrossing(
                            competitorNumber,
                            endLineName,
                            timeOfDay,
                            ev.Sector.Time.Value.TotalSeconds,
                            false,
                            sessionTime,
                            true ) );
                        retList.Add( new HeartbeatMessage( eTrackStatus.NoChange, -1, remainingLaps, sessionTime, timeOfDay ) );
                    }
                }

                if( ev.Lap != null && ev.Competitor != null )
                {
                    // The lap time goes out in seconds together with session time and time of day.
                    retList.Add( new BasicTimeCrossingMessage( competitorNumber, ev.Lap.Time.TotalSeconds, sessionTime, false, false, timeOfDay ) );
                    retList.Add( new HeartbeatMessage( eTrackStatus.NoChange, -1, remainingLaps, sessionTime, timeOfDay ) );

                    // Check if lap results already arrived for this crossing
                    var matchKey = MakeLapResultKey( carNumber, (long)ev.RaceTime.TotalMilliseconds );
                    if( _lapResultBuffer.TryGetValue( matchKey, out var bufferedMessages ) )
                    {
                        if( bufferedMessages != null )
                        {
                            // Lap results arrived before this crossing — emit them after the crossing
                            retList.AddRange( bufferedMessages );
                        }
                        // The entry is removed once paired, so each key pairs one crossing with
                        // one set of results.
                        _lapResultBuffer.Remove( matchKey );
                    }
                    else
                    {
                        // Crossing arrived first — buffer it, results may come later
                        _lapResultBuffer[matchKey] = null;
                    }
                }

                if( ev.Message != null && !string.IsNullOrWhiteSpace( ev.Message.Message ) )
                {
                    // Free-text messages are passed on as race-control messages.
                    retList.Add( new GeneralRaceControlMessage( ev.Message.Message, sessionTime, timeOfDay ) );
                    retList.Add( new HeartbeatMessage( eTrackStatus.NoChange, -1, remainingLaps, sessionTime, timeOfDay ) );
                }
            }

            // This runs for duplicate events too. The "|speed" key lets each event id produce one
            // speed reading, and events without an id are handled every time.
            if( ev.Speed != null && ev.Competitor != null )
            {
                // Speed events get their own dedup key so they are handled only once
                if( ev.Speed.Speed.HasValue )
                {
                    if( string.IsNullOrWhiteSpace( ev.Id ) || seenEventIds.Add( ev.Id + "|speed" ) )
                    {
                        // A crossing at loop "INT2" gives the trap "INT2SPD", and a speed without
                        // a passing falls back to "Speed1". That is also the default trap name in
                        // the track layout.
                        var speedTrapName = GetSpeedTrapBaseName( ev.Passing?.LoopId, true ) ?? "Speed1";
                        retList.Add( new LoopCrossingMessage( competitorNumber, speedTrapName, timeOfDay, sessionTime, false ) );
                        retList.Add( new SpeedTrapCrossingMessage(
                            competitorNumber,
                            speedTrapName,
                            ev.Speed.Speed.Value,
                            -1,
                            -1,
                            sessionTime, false ) );
                        retList.Add( new HeartbeatMessage( eTrackStatus.NoChange, -1, remainingLaps, sessionTime, timeOfDay ) );

                        if( !isDuplicateEvent && !string.IsNullOrWhiteSpace( ev.Passing?.LoopId ) )
                        {
                            retList.AddRange( _feedManager.ProcessExternalLoopCrossing( competitorNumber, ev.Passing.LoopId, 0, sessionTime ) );
                        }
                    }
                }
            }

            if( ev.TrackLimitDetail != null && ev.Competitor != null )
            {
                // Each event id gives one track-limit warning, and the incident date, when
                // present, sets the time.
                if( string.IsNullOrWhiteSpace( ev.Id ) || seenEventIds.Add( ev.Id + "|tlw" ) )
                {
                    var (timeOfDayValue, sessionTimeValue) = CalculateIncidentTime( ev.TrackLimitDetail.IncidentDate, ev.RealTime, timeOfDay, sessionTime );
                    retList.Add( new BrivoVik.Core.Definitions.Communication.Implementation.Messages.TrackLimitsWarningMessage(
                        competitorNumber,
                        sessionTimeValue,
                        timeOfDayValue,
                        ev.TrackLimitDetail.TurnId ?? "",
                        "TLW",
                        ""
                    ) );
                }
            }

            if( ev.InvalidationDetail != null && ev.Competitor != null )
            {
                // Only invalidations with Invalid set delete a lap, and each event id does so
                // once.
                if( ev.InvalidationDetail.Invalid )
                {
                    if( string.IsNullOrWhiteSpace( ev.Id ) || seenEventIds.Add( ev.Id + "|inv" ) )
                    {
                        var (timeOfDayValue, sessionTimeValue) = CalculateIncidentTime( ev.InvalidationDetail.IncidentDate, ev.RealTime, timeOfDay, sessionTime );
                        // The time of day is converted to UTC milliseconds for the deleted-lap
                        // timestamp. For example, 1000.25 s gives 1000250 ms.
                        retList.Add( new BrivoVik.Core.Definitions.Communication.Implementation.Messages.DeletedLapMessage(
                            competitorNumber,
                            -1,
                            DateTimeOffset.FromUnixTimeMilliseconds( (long)( timeOfDayValue * 1000 ) ).UtcDateTime,
                            sessionTimeValue
                        ) );
                    }
                }
            }

            // Finish detection: competitor is finishing the session
            if( !isDuplicateEvent && ev.Competitor != null && ev.Competitor.IsFinishing )
            {
                // A finishing competitor gets a Finished status, but only from events that are not
                // duplicates.
                retList.Add( new BrivoVik.Core.Definitions.Communication.Implementation.Messages.CarStatusUpdateMessage( competitorNumber, eCarStatus.Finished ) );
            }
            
        }

        return retList;
    }

    private List<BaseTimingMessage> HandleTrackingItem( string payload, DateTime messageTime )
    {
        var retList = new List<BaseTimingMessage>();
        // The bare payload is echoed as raw text even when parsing fails or the item is dropped.
        retList.Add( new RawTextMessage( messageTime, payload ) );
        TrackingItem item = null;

        try
        {
            item = JsonSerializer.Deserialize<TrackingItem>( payload, _jsonOptions );
        }
        catch( Exception exc )
        {
            // A parse error is logged here and only the raw message is returned, so
            // ProcessKafkaMessage's catch is not reached.
            Logger.Error( exc, "{1D5D2D54-2A61-4E5D-A83C-0EFAE5D0C53D}", "Error parsing TrackingItem payload" );
            return retList;
        }

        if( item == null )
        {
            return retList;
        }

        // Items without both latitude and longitude yield no GPS point.
        if( !item.Latitude.HasValue || !item.Longitude.HasValue )
        {
            return retList;
        }

        // Deduplicate per-device by tracking item timestamp
        if( _lastTrackingItemTimeByDevice.TryGetValue( item.DeviceId, out var lastTime ) && lastTime == item.Time )
        {
            // Only an item with the same timestamp as the device's previous item is dropped. An
            // older timestamp still passes.
            return retList;
        }
        _lastTrackingItemTimeByDevice[item.DeviceId] = item.Time;

        // Use actual timestamp from the device; fall back to message time if not set
        var itemTime = item.Time == DateTimeOffset.MinValue ? messageTime : item.Time.UtcDateTime;
        // A missing GPS speed is sent as -1.
        var speed = item.GpsSpeed ?? -1.0;

        // Extra values stay nullable, so a channel the device did not send stays null.
        var extraData = new Dictionary<string, double?>
        {
            { "gpsAcc", item.GpsAccuracy },
            { "brake", item.Brake },
            { "throttle", item.Throttle },
            { "steering", item.Steering },
            { "rpm", item.RPM },
            { "gear", item.Gear },
            { "latAcc", item.LateralAcceleration },
            { "lonAcc", item.LongitudinalAcceleration }
        };

        // The device id, as a string, identifies the car for this GPS point.
        retList.Add( new BrivoVik.Core.Definitions.Communication.Messages.CarGpsPointMessage(
            itemTime,
            item.DeviceId.ToString(),
            item.Latitude.Value,
            item.Longitude.Value,
            speed,
            true,
            false,
            true,
            extraData ) );

        return retList;
    }

    private List<BaseTimingMessage> HandleWeatherData( WeatherData weather )
    {
        var retList = new List<BaseTimingMessage>();
        if( weather == null )
        {
            return retList;
        }

        // The timestamp in Unix seconds is used as both session time and time of day, and a
        // missing wind direction stays null.
        retList.Add( new WeatherTSMessage
        {
            SessionTime = weather.Timestamp.ToUnixTimeMilliseconds() / 1000.0,
            TimeOfDay = weather.Timestamp.ToUnixTimeMilliseconds() / 1000.0,
            AirTemperature = weather.AirTemp,
            TrackTemperature = weather.TrackTemp,
            WindSpeed = weather.WindSpeed,
            WindDirection = weather.WindDirection != null ? weather.WindDirection.Value : null,
            AirPressure = weather.AirPressure
        } );

        return retList;
    }

    private void HandleSessionStart( string sessionId, SessionEvent ev, List<BaseTimingMessage> retList )
    {
        // The guards below return without emitting anything. Because the session is not marked as
        // started, a later green flag can try again.
        if( string.IsNullOrWhiteSpace( sessionId ) || ev == null )
        {
            return;
        }

        if( _sessionStartEmitted.Contains( sessionId ) )
        {
            return;
        }

        // Safety guard: refuse to re-start a session that has already finished.
        // This can happen when the session info for an already-finished session was not yet
        // cached at the time we check, or when events are replayed from the beginning.
        if( _finishedSessionIds.Contains( sessionId ) &&
            !string.Equals( sessionId, _forcedSessionId, StringComparison.OrdinalIgnoreCase ) )
        {
            // Finished sessions are never restarted here, except for the forced session.
            return;
        }

        // A green flag seen before the session's list entry is logged and ignored.
        if( !_sessionInfoById.TryGetValue( sessionId, out var sessionInfo ) )
        {
            Logger.WarnExt( "{8D3F9C59-8E6D-4C2F-A3D4-78CDBA0C9A21}", $"Kafka session start seen before SessionList: sessionId={sessionId}" );
            return;
        }

        // Look up session data from our dictionary (it may not be set on sessionInfo)
        _sessionDataById.TryGetValue( sessionId, out var sessionData );

        // When the flagged session is not the active one, switching to it clears per-session
        // state, including the cached session data looked up just above.
        if( _activeSessionId != sessionId )
        {
            retList.AddRange( ResetSessionVariables( sessionId ) );
        }

        var startOfDay = ev.RaceTime != TimeSpan.Zero
            ? ev.RealTime.Subtract( ev.RaceTime )
            : ev.RealTime;
        // Stores the start in Unix seconds. Events with zero RaceTime then get their session time
        // from this value.
        _sessionStartTimeOfDay = startOfDay.ToUnixTimeMilliseconds() / 1000.0;
        _sessionStartEmitted.Add( sessionId );

        // The start goes in as Unix milliseconds. The offset comes from the session data, or 0
        // when that data is missing.
        sessionInfo.SessionStartTime = startOfDay.ToUnixTimeMilliseconds();
        sessionInfo.UTCOffset = sessionData?.EstimatedStartTime.Offset.TotalHours ?? 0;
        sessionInfo.SessionTimeOfDayMode = eSessionTimeOfDayMode.Chrono;

        retList.Add( sessionInfo );

        var seenClasses = new HashSet<string>( StringComparer.OrdinalIgnoreCase );
        // The session's own cached entry list is preferred. Without one, competitor messages are
        // rebuilt from the current maps or borrowed from another session.
        if( _entryListBySession.TryGetValue( sessionId, out var cachedMessages ) && cachedMessages.Count > 0 )
        {
            foreach( var classMsg in cachedMessages.OfType<ClassInformationMessage>() )
            {
                seenClasses.Add( classMsg.ClassDescription );
            }
            retList.AddRange( cachedMessages );
        }
        else
        {
            retList.AddRange( BuildCurrentCompetitorMessages( seenClasses ) );
        }

        if( _sessionSerieNameById.TryGetValue( sessionId, out var serieName ) && !string.IsNullOrWhiteSpace( serieName ) && serieName != _lastEventName )
        {
            _lastEventName = serieName;
            // This event message is stamped with the green flag's real time in UTC.
            retList.Add( new EventMessage( serieName, ev.RealTime.UtcDateTime ) );
        }

        // Emit track information using stored session data
        if( sessionData != null )
        {
            // Track layout is sent only when the raw session data is still cached for this
            // session.
            var trackInfo = BuildTrackInformationMessage( sessionData );
            if( trackInfo != null )
            {
                retList.Add( trackInfo );
            }
        }
    }

    private List<BaseTimingMessage> BuildCurrentCompetitorMessages( HashSet<string> seenClasses )
    {
        var messages = new List<BaseTimingMessage>();
        // An empty map, as after a session reset, falls back to another session's entry list. The
        // session chosen is the one whose raw competitor list was cached most recently under that
        // session's key, and sessions without such a record sort last.
        if( _competitors.Count == 0 )
        {
            // Try to get competitor data from a previously cached session's entry list
            var bestSession = _entryListBySession.Keys
                .Where( k => !string.Equals( k, _activeSessionId, StringComparison.OrdinalIgnoreCase ) )
                .OrderByDescending( k => _lastRawBySessionAndTopic.TryGetValue( k + "|sessioncompetitorlists", out var r ) ? r.MessageTime : DateTime.MinValue )
                .FirstOrDefault();

            if( bestSession != null )
            {
                Logger.InfoExt( "{F1A2B3C4-D5E6-7890-ABCD-EF1234567891}", "Using competitor data from session " + bestSession );
                var fallback = _entryListBySession[bestSession];
                foreach( var classMsg in fallback.OfType<ClassInformationMessage>() )
                {
                    seenClasses.Add( classMsg.ClassDescription );
                }
                return fallback;
            }
        }

        // Each competitor gets a class message for a class not yet seen, a competitor message, and
        // driver messages. The first listed driver id is flagged current.
        foreach( var competitor in _competitors.Values )
        {
            if( !string.IsNullOrWhiteSpace( competitor.ClassId ) && seenClasses.Add( competitor.ClassId ) )
            {
                messages.Add( new ClassInformationMessage( competitor.ClassId, competitor.ClassId ) );
            }

            messages.Add( new CompetitorMessage(
                competitor.Bib,
                competitor.Bib,
                competitor.Transponder,
                0,
                competitor.ClassId,
                competitor.TeamName,
                competitor.CarType ) );

            var idx = 0;
            foreach( var driverId in competitor.DriverIds )
            {
                // Unknown driver ids are skipped but still take a position, so if the first id is
                // unknown no driver is flagged current.
                if( _drivers.TryGetValue( driverId, out var driver ) )
                {
                    messages.Add( new DriverMessage(
                        "",
                        ( driver.FirstName + " " + driver.LastName ).Trim(),
                        competitor.Bib,
                        idx == 0,
                        driver.ShortName ) );
                }
                idx++;
            }
        }

        return messages;
    }

    /// <summary>
    /// Each threshold fires once, when session time first goes strictly past it. For "1/2", an
    /// event at 3600.5 s fires the 3600 threshold, but an event at exactly 3600 does not.
    /// ResetSessionVariables re-arms all thresholds.
    /// </summary>
    private void CheckResetTlw( double sessionTime, List<BaseTimingMessage> retList )
    {
        if( _resetTlwElapsedTimes == null )
        {
            return;
        }

        foreach( var elapsedTime in _resetTlwElapsedTimes.Keys.ToList() )
        {
            if( sessionTime > elapsedTime && _resetTlwElapsedTimes[elapsedTime] == false )
            {
                _resetTlwElapsedTimes[elapsedTime] = true;
                retList.Add( new BrivoVik.Core.Definitions.Communication.Implementation.Messages.TrackLimitsWarningMessage( true ) );
            }
        }
    }

    private (double timeOfDay, double sessionTime) CalculateIncidentTime( DateTime? incidentDate, DateTimeOffset realTime, double defaultTimeOfDay, double defaultSessionTime )
    {
        // With an incident date, the time of day is that date read with the event's offset, and
        // session time shifts by the same amount. The result is never below 0. For example, an
        // incident 20 s before an event at session time 600 gives 580.
        var timeOfDay = incidentDate.HasValue
            ? new DateTimeOffset( incidentDate.Value, realTime.Offset ).ToUnixTimeMilliseconds() / 1000.0
            : defaultTimeOfDay;

        var sessionTime = incidentDate.HasValue
            ? Math.Max( 0, defaultSessionTime + ( timeOfDay - defaultTimeOfDay ) )
            : defaultSessionTime;

        return (timeOfDay, sessionTime);
    }

    /// <summary>
    /// This overload names no topic, so the reinit it handles is not recorded in the open-reinit
    /// set.
    /// </summary>
    private List<T> MergeReinit<T>( string key, ReinitInfo reinit, List<T> items )
    {
        return MergeReinit( key, reinit, items, null );
    }

    /// <summary>
    /// Part 1 starts a fresh buffer, warning if an incomplete one is dropped. Parts that arrive
    /// without a part 1 start a buffer implicitly. When the part number reaches the part count, the
    /// merged list is returned and the buffer and topic flag are cleared. Until then it returns
    /// null, which callers treat as "wait". For example, parts of 10, 10 and 5 items give null,
    /// null, then 25 items.
    /// </summary>
    private List<T> MergeReinit<T>( string key, ReinitInfo reinit, List<T> items, string topicName )
    {
        if( reinit == null )
        {
            return items;
        }

        if( reinit.ReinitPartNumber == 1 )
        {
            if( _reinitBuffers.TryGetValue( key, out var prev ) && prev.Count > 0 )
            {
                Logger.WarnExt( "{D2E3F4A5-6B7C-8D9E-0F1A-2B3C4D5E6F7A}", $"Reinit buffer for {key} was incomplete ({prev.Count} items), discarding previous partial reinit" );
            }
            _reinitBuffers[key] = new List<object>();
            if( topicName != null )
            {
                _activeReinitTopics.Add( topicName );
            }
        }

        if( !_reinitBuffers.TryGetValue( key, out var buffer ) )
        {
            buffer = new List<object>();
            _reinitBuffers[key] = buffer;
        }

        if( items != null )
        {
            foreach( var item in items )
            {
                buffer.Add( item );
            }
        }

        if( reinit.ReinitPartNumber >= reinit.ReinitPartsCount )
        {
            _reinitBuffers.Remove( key );
            if( topicName != null )
            {
                _activeReinitTopics.Remove( topicName );
            }
            return buffer.Cast<T>().ToList();
        }

        return null;
    }

    /// <summary>
    /// Returns the items of an incomplete reinit and discards its buffer. It returns null when
    /// nothing is buffered, and the topic's open-reinit flag is left unchanged.
    /// </summary>
    private List<T> FlushReinitBuffer<T>( string key )
    {
        if( !_reinitBuffers.TryGetValue( key, out var buffer ) || buffer.Count == 0 )
        {
            return null;
        }
        Logger.WarnExt( "{E3F4A5B6-7C8D-9E0F-1A2B-3C4D5E6F7A8B}", $"Flushing incomplete reinit buffer for {key} ({buffer.Count} items)" );
        _reinitBuffers.Remove( key );
        return buffer.Cast<T>().ToList();
    }

    /// <summary>
    /// Makes newSessionId active and clears per-session state. It leaves the cross-session caches
    /// untouched: session info, started and finished sets, processed event ids, entry lists and raw
    /// payload caches. The returned raw messages replay the payloads cached while newSessionId was
    /// active. An empty id replays those received before any session was active.
    /// </summary>
    private List<BaseTimingMessage> ResetSessionVariables( string newSessionId )
    {
        Logger.InfoExt( "{A3C1E7F2-9B4D-4A6E-B8C2-5D0F1E2A3B4C}", $"Kafka session reset: [{_activeSessionId}] -> [{newSessionId}]" );
        _activeSessionId = newSessionId;
        _competitors.Clear();
        _drivers.Clear();
        _loopIndexById.Clear();
        _classes.Clear();
        _lastTrackingItemTimeByDevice.Clear();
        _sessionStartTimeOfDay = -1;
        _lapResultBuffer.Clear();
        _reinitBuffers.Clear();
        _activeReinitTopics.Clear();
        _sessionDataById.Clear();

        // The feed manager and the track-limit reset flags return to their initial state along
        // with the maps.
        _feedManager.Reset();
        if( _resetTlwElapsedTimes != null )
        {
            foreach( var key in _resetTlwElapsedTimes.Keys.ToList() )
            {
                _resetTlwElapsedTimes[key] = false;
            }
        }

        var retList = new List<BaseTimingMessage>();
        foreach( var prefix in new[] { "sessionlists", "sessioncompetitorlists" } )
        {
            if( _lastRawBySessionAndTopic.TryGetValue( newSessionId + "|" + prefix, out var cached ) )
            {
                retList.Add( new RawTextMessage( cached.MessageTime, cached.Topic + "|" + cached.Payload ) );
            }
        }

        return retList;
    }

    private AdvTrackInformationMessage BuildTrackInformationMessage( Session session )
    {
        if( session?.Loops == null || session.Loops.Count == 0 )
        {
            return null;
        }

        // Loops are numbered in list order, skipping nulls, and the numbers are recorded in the
        // loop-index map. FINISH is the start/finish line, and every other loop is a forward loop.
        var loops = new List<LoopInfo>();
        var loopIndex = 0;
        foreach( var loop in session.Loops )
        {
            if( loop == null )
            {
                continue;
            }

            var type = string.Equals( loop.Id, "FINISH", StringComparison.OrdinalIgnoreCase )
                ? TrackDefinition.eLoopType.StartFinish
                : TrackDefinition.eLoopType.Forward;

            _loopIndexById[loop.Id] = loopIndex;
            loops.Add( new LoopInfo( loop.Id, loop.Distance, loopIndex, type ) );
            loopIndex++;
        }

        var sectors = new List<SectorInfo>();
        var advSectors = new List<SectorInfo>();

        // Build standard backend sectors (INT boundaries + FINISH)
        var finishLoop = session.Loops.FirstOrDefault( l => l != null && string.Equals( l.Id, "FINISH", StringComparison.OrdinalIgnoreCase ) );
        // Loop ids starting with INT count as intermediate loops unless they end in SPD. They are
        // sorted by id.
        var intLoops = session.Loops
            .Where( l => l != null && l.Id != null && l.Id.StartsWith( "INT", StringComparison.OrdinalIgnoreCase ) && !l.Id.EndsWith( "SPD", StringComparison.OrdinalIgnoreCase ) )
            .OrderBy( l => l.Id, StringComparer.OrdinalIgnoreCase )
            .ToList();

        // The circuit length is taken as the largest loop distance, which the wrap-around sector
        // lengths rely on.
        var trackCircuitLength = session.Loops.Where(x => x != null).Max(x => x.Distance);

        var standardSectors = new List<SectorInfo>();
        // n intermediate loops give n+1 sectors. When a sector's end lies before its start, the
        // length wraps around the circuit. For example, with FINISH at 4000 and INT1 at 1000, S1
        // is 4000 - 4000 + 1000 = 1000.
        if( finishLoop != null && intLoops.Count > 0 )
        {
            // Sector 1: FINISH → first INT
            // Subsequent: between INT loops, last: INT → FINISH
            for( var i = 0; i <= intLoops.Count; i++ )
            {
                var startLoop = i == 0 ? finishLoop : intLoops[i - 1];
                var endLoop = i == intLoops.Count ? finishLoop : intLoops[i];
                var isStart = i == 0;
                var isEnd = i == intLoops.Count;
                var length = endLoop.Distance >= startLoop.Distance
                    ? endLoop.Distance - startLoop.Distance
                    : trackCircuitLength - startLoop.Distance + endLoop.Distance;
                standardSectors.Add( new SectorInfo( $"S{i + 1}", startLoop.Id, endLoop.Id, length, isEnd, isStart ) );
            }
        }

        // Build micro-sectors if enabled (replaces backend sectors)
        if( _useMicroSectorsAsMainSectors && _microSectorDefinitions.Count > 0 )
        {
            // Micro sectors become the main sectors. A start or end line not found among the loops
            // counts as distance 0, and the same wrap rule applies.
            for( var i = 0; i < _microSectorDefinitions.Count; i++ )
            {
                var ms = _microSectorDefinitions[i];
                var isEnd = i == _microSectorDefinitions.Count - 1;
                var isStart = i == 0;

                var startLoop = session.Loops?.FirstOrDefault( l => l != null && string.Equals( l.Id, ms.SectorStartLine, StringComparison.OrdinalIgnoreCase ) );
                var endLoop = session.Loops?.FirstOrDefault( l => l != null && string.Equals( l.Id, ms.SectorEndLine, StringComparison.OrdinalIgnoreCase ) );

                var startDist = startLoop?.Distance ?? 0;
                var endDist = endLoop?.Distance ?? 0;
                var length = endDist >= startDist
                    ? endDist - startDist
                    : trackCircuitLength - startDist + endDist;

                sectors.Add( new SectorInfo(
                    ms.SectorName,
                    ms.SectorStartLine,
                    ms.SectorEndLine,
                    length,
                    isEnd,
                    isStart ) );
            }

            // The standard sectors move to the advanced list with end lines renamed S1..Sn. These
            // match the names the event handler uses for sector times in micro-sector mode.
            for (var i = 0; i < standardSectors.Count; i++)
            {
                var sector = standardSectors[i];
                advSectors.Add(new SectorInfo(
                    sector.SectorName,
                    sector.StartTimeLine,
                    "S" + ( ( i + 1 ) ),
                    sector.SectorLength,
                    sector.BlockBestOnInLap,
                    sector.BlockBestOnOutLap ) );
            }
        }
        else
        {
            // Use standard backend sectors
            sectors.AddRange( standardSectors );
        }

        // Speed traps from session loops ending with SPD, SPDIN, or SPDOUT
        var speedTraps = new List<SpeedTrapInfo>();
        // Only loops whose ids end in SPD, SPDIN or SPDOUT define traps. Each base name is added
        // once, numbered in order of first appearance, and the feed manager's traps are appended.
        var speedTrapNames = new HashSet<string>( StringComparer.OrdinalIgnoreCase );
        foreach( var loop in session.Loops.Where( l => l != null && l.Id != null ) )
        {
            var baseName = GetSpeedTrapBaseName( loop.Id, false );
            if( baseName != null && speedTrapNames.Add( baseName ) )
            {
                speedTraps.Add( new SpeedTrapInfo( baseName, speedTraps.Count ) );
            }
        }
        foreach( var feedTrap in _feedManager.GetSpeedTraps() )
        {
            speedTraps.Add( feedTrap );
        }

        // Default fallback if no speed traps found
        if( speedTraps.Count == 0 )
        {
            speedTraps.Add( new SpeedTrapInfo( "Speed1", 0 ) );
        }

        // Feed-manager sectors are added unless an advanced sector with the same name exists.
        foreach( var item in _feedManager.GetSectors() )
        {
            if( !advSectors.Any( x => x.SectorName == item.SectorName ) )
            {
                advSectors.Add( item );
            }
        }

        // The sector count is passed as a string, and the two extra sector lists are empty.
        return new AdvTrackInformationMessage(
            sectors,
            new List<SectorInfo>(),
            new List<SectorInfo>(),
            speedTraps,
            advSectors,
            loops,
            session.TrackName,
            trackCircuitLength,
            0,
            sectors.Count.ToString(),
            false );
    }

    /// <summary>
    /// Gets the base speed trap name from a loop ID.
    /// - "INT2" -> "INT2SPD" (regular loop, crossing messages only)
    /// - "INT2SPD" -> "INT2SPD" (already a speed trap)
    /// - "INT2SPDIN" -> "INT2SPD"
    /// - "INT2SPDOUT" -> "INT2SPD"
    /// </summary>
    private static string GetSpeedTrapBaseName( string loopId, bool isCrossing )
    {
        if( string.IsNullOrEmpty( loopId ) )
        {
            return null;
        }
        // For crossings, a loop id not ending in SPD or SPDOUT gets "SPD" appended. When building
        // the layout, such an id returns null and defines no trap.
        if( isCrossing && !loopId.EndsWith( "SPD", StringComparison.OrdinalIgnoreCase ) && !loopId.EndsWith( "SPDOUT", StringComparison.OrdinalIgnoreCase ) )
        {
            return loopId + "SPD";
        }
        if( loopId.EndsWith( "SPD", StringComparison.OrdinalIgnoreCase ) )
        {
            return loopId;
        }
        if( loopId.EndsWith( "SPDIN", StringComparison.OrdinalIgnoreCase ) )
        {
            return loopId.Substring( 0, loopId.Length - 2 ); // Remove "IN"
        }
        if( loopId.EndsWith( "SPDOUT", StringComparison.OrdinalIgnoreCase ) )
        {
            return loopId.Substring( 0, loopId.Length - 3 ); // Remove "OUT"
        }
        return null;
    }

    /// <summary>
    /// Key format is "prefix:id", for example "SessionEventList:" followed by the session id.
    /// </summary>
    private static string MakeReinitKey( string prefix, string idValue )
    {
        return prefix + ":" + idValue;
    }

    private static string MakeLapResultKey( string competitorId, long raceTimeMs )
    {
        return $"lapresult:{competitorId}|{raceTimeMs}";
    }

    /// <summary>
    /// Only Race maps to a race. Every other session type, known or not, is treated as practice.
    /// </summary>
    private static eSessionType MapSessionType( Session.SessionType sessionType )
    {
        switch( sessionType )
        {
            case Session.SessionType.Practice:
                return eSessionType.Practice;
            case Session.SessionType.Race:
                return eSessionType.Race;
            default:
                return eSessionType.Practice;
        }
    }

    /// <summary>
    /// Finish types without a mapping give null, which leaves the race-length mode unset.
    /// </summary>
    private static eRaceLengthMode? MapRaceLengthMode( Session session )
    {
        switch( session.FinishType )
        {
            case Session.RoundFinishType.Timed:
                return eRaceLengthMode.Timed;
            case Session.RoundFinishType.MaximumLapAndTimeExpires:
                return eRaceLengthMode.TimedPlusOneLap;
            case Session.RoundFinishType.LapCountAndLeader:
            case Session.RoundFinishType.LapCountAndOrTime:
                return eRaceLengthMode.Laps;
            default:
                return null;
        }
    }

    /// <summary>
    /// Both red variants map to Red. Any flag not listed gives Unknown.
    /// </summary>
    private static eTrackStatus MapTrackStatus( SessionEvent.FlagType flag )
    {
        switch( flag )
        {
            case SessionEvent.FlagType.Green:
                return eTrackStatus.Green;
            case SessionEvent.FlagType.FullCourseYellow:
                return eTrackStatus.FullCourseYellow;
            case SessionEvent.FlagType.Safety:
                return eTrackStatus.Safety;
            case SessionEvent.FlagType.Code60:
                return eTrackStatus.Code60;
            case SessionEvent.FlagType.CheckeredFlag:
                return eTrackStatus.CheckeredFlag;
            case SessionEvent.FlagType.RedA:
            case SessionEvent.FlagType.RedB:
                return eTrackStatus.Red;
            default:
                return eTrackStatus.Unknown;
        }
    }

    /// <summary>
    /// Returns null for flags with no text, so no race-control message is added for them.
    /// </summary>
    private static string GetTrackStatusRaceControlMessage( SessionEvent.FlagType flag )
    {
        switch( flag )
        {
            case SessionEvent.FlagType.Green:
                return "Green Flag";
            case SessionEvent.FlagType.Safety:
                return "Safety Car";
            case SessionEvent.FlagType.FullCourseYellow:
                return "Full Course Yellow";
            case SessionEvent.FlagType.Code60:
                return "Code 60";
            case SessionEvent.FlagType.RedA:
            case SessionEvent.FlagType.RedB:
                return "Red Flag";
            case SessionEvent.FlagType.CheckeredFlag:
                return "Chequered Flag";
            default:
                return null;
        }
    }

    private static string GetLocalTrackStatusRaceControlMessage( SessionEvent.SessionFlagEventDetail flag )
    {
        // Locally a full-course-yellow flag reads "Yellow", and the location is added by element
        // type. For example, a yellow at corner "5" gives "Yellow at Turn 5". Other element types
        // return null.
        var flagText = flag.Flag == SessionEvent.FlagType.Green ? "Green Flag" : (flag.Flag == SessionEvent.FlagType.FullCourseYellow ? "Yellow" : GetTrackStatusRaceControlMessage( flag.Flag ));
        if( flagText == null )
            return null;

        var location = string.IsNullOrWhiteSpace( flag.TypeId ) ? "" : flag.TypeId.Trim();
        switch( flag.Type )
        {
            case SessionEvent.FlagTrackElementType.CornerNumber:
                return string.IsNullOrWhiteSpace( location ) ? flagText : flagText + " at Turn " + location;
            case SessionEvent.FlagTrackElementType.Sector:
                return string.IsNullOrWhiteSpace( location ) ? flagText : flagText + " in Sector " + location;
            case SessionEvent.FlagTrackElementType.Track:
                return string.IsNullOrWhiteSpace( location ) ? flagText : flagText + " at MP " + location;
            default:
                return null;
        }
    }

    /// <summary>
    /// Returns "" for a blank id, the raw id when the competitor is unknown, and the bib otherwise.
    /// Placeholders with an empty bib return "".
    /// </summary>
    private string GetCompetitorNumber( string competitorId )
    {
        if( string.IsNullOrWhiteSpace( competitorId ) )
        {
            return "";
        }

        if( !_competitors.TryGetValue( competitorId, out var info ) )
        {
            return competitorId;
        }

        return info.Bib;
    }

    /// <summary>
    /// Returns the loop's index as a string, the raw id when the loop is unknown, and "" for a
    /// blank id.
    /// </summary>
    private string GetLoopNumber( string loopId )
    {
        if( string.IsNullOrWhiteSpace( loopId ) )
        {
            return "";
        }

        if( !_loopIndexById.TryGetValue( loopId, out var idx ) )
        {
            return loopId;
        }

        return idx.ToString();
    }

    /// <summary>
    /// A missing span becomes -1, the value used for unknown times in the outgoing messages.
    /// </summary>
    private static double ToSeconds( TimeSpan? span )
    {
        if( !span.HasValue )
        {
            return -1;
        }

        return span.Value.TotalSeconds;
    }
}
