using Confluent.Kafka;
using BeldeVel.Core.NETStandard.Logging;
using BrivoVik.Core.Definitions.Communication;
using GalveZa.Core.Definitions.Communication.Messages;
using BrivoVik.Core.Definitions.Communication.SwissTimingKafka;
using KafkaSession = BrivoVik.Core.Definitions.Communication.SwissTimingKafka.Session;
using BrivoVik.Core.CS.CommunicationInterfaces.MessageParsers;
using NLog;
using System;
using System.Linq;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace BrivoVik.Core.CS.CommunicationInterfaces
{
    public class SwissTimingKafkaInterface : ICommunicationInterface
    {
        private static readonly ExtendedLogger Logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

        private readonly IKafkaMessageParser _messageParser;
        private readonly ITandSMessageRecevier _messageReceiver;
        private readonly List<string> _topics;
        private readonly IReadOnlyList<string> _seekEarliestTopics;
        private static readonly IReadOnlyList<string> _seekLastTopics = new[] { "SessionLists" };
        private static readonly IReadOnlyList<string> _seekSessionStartTopics = new[] { "EventLists" };
        private readonly ConsumerConfig _consumerConfig;
        private IConsumer<Ignore, string>? _consumer;
        private IProducer<Null, string>? _producer;
        private CancellationTokenSource? _cts;
        private Task? _consumerTask;
        private Timer? _heartbeatTimer;
        private DateTime _lastMessageReceivedUtc = DateTime.MinValue;

        // ---- Startup buffer: messages received before we know the active session ----
        // During Kafka catch-up, ALL messages are buffered (not dispatched) and the
        // time-travel SessionLists selection picks the best start point.  Only then
        // are active-session messages dispatched.

        #region Startup Buffer

        /// <summary>Messages buffered during initial Kafka catch-up (no active session known yet).</summary>
        private readonly List<(string Topic, string Value, DateTime MessageTime)> _startupBuffer = new();

        /// <summary>True after the first catch-up flush has dispatched the best session's messages.
        /// Subsequent messages are always dispatched live.</summary>
        private bool _caughtUp;

        /// <summary>Topic → high watermark captured at partition-assignment time.
        /// When the consumer reads past this offset during initial catch-up the topic is "caught up".</summary>
        private readonly Dictionary<string, long> _catchUpHighWatermarks = new(StringComparer.OrdinalIgnoreCase);

        #endregion

        #region Cross-Topic Catch-Up Dependencies

        /// <summary>Timeout for waiting for SessionCompetitorLists after the main consumer catches up.
        /// If SessionCompetitorLists isn't received within this time, we give up and flush the buffer.</summary>
        private static readonly TimeSpan SessionCompetitorListsTimeout = TimeSpan.FromSeconds(10);

        /// <summary>Topics that wait for SessionCompetitorLists before processing (race-condition fix).</summary>
        private static readonly HashSet<string> _requiresSessionCompetitorLists = new(StringComparer.OrdinalIgnoreCase) { "EventLists" };

        /// <summary>Topics that wait for EventLists catch-up before processing
        /// (e.g. SessionCompetitorResultLists needs the full stage/stroke list).</summary>
        private static readonly HashSet<string> _requiresEventListsCatchUp = new(StringComparer.OrdinalIgnoreCase) { "SessionCompetitorResultLists" };

        /// <summary>True once SessionCompetitorLists for the active session has been received.</summary>
        private bool _sessionCompetitorListsReceived;

        /// <summary>True once EventLists have been consumed up to the seek high-watermark.</summary>
        private bool _eventListsCaughtUp;

        /// <summary>Messages received on dependency topics buffered until their prerequisite topic is ready.</summary>
        private readonly List<(string Topic, string Value, DateTime MessageTime)> _waitingForSessionCompetitorLists = new();
        private readonly List<(string Topic, string Value, DateTime MessageTime)> _waitingForEventListsCatchUp = new();

        /// <summary>EventLists partition high-watermark captured during session seek.
        /// Once the consumer reads past this offset, EventLists are caught up.</summary>
        private long _eventListsSeekHighWatermark = -1;

        private static readonly System.Text.Json.JsonSerializerOptions _seekJsonOptions = new()
        {
            PropertyNameCaseInsensitive = true,
            Converters = { new System.Text.Json.Serialization.JsonStringEnumConverter(System.Text.Json.JsonNamingPolicy.CamelCase, allowIntegerValues: true) }
        };

        /// <summary>Maximum time to wait for the main consumer to catch up.
        /// If no more messages arrive for this long, we consider catch-up complete
        /// and flush the buffer. Needed with auto-commit because consumer group
        /// offsets persist across restarts — Kafka may never return null once past
        /// the committed position, and uncommitted messages from previous runs would
        /// block catch-up forever.</summary>
        private readonly TimeSpan _catchUpConsumeTimeout;

        /// <summary>UTC timestamp of the last heartbeat log entry.</summary>
        private DateTime _lastHeartbeatLogUtc = DateTime.MinValue;
        /// <summary>UTC timestamp when the main consumer caught up (for SessionCompetitorLists timeout).</summary>
        private DateTime _caughtUpUtc = DateTime.MinValue;
        #endregion

        public SwissTimingKafkaInterface(ITandSMessageRecevier aMessageReceiver, IKafkaMessageParser aMessageParser, string aHost, int aPort)
        {
            _messageReceiver = aMessageReceiver;
            _messageParser = aMessageParser;

            var bootstrapServers = $"{aHost}:{aPort}";
            _consumerConfig = BuildConsumerConfig(
                bootstrapServers,
                aMessageParser.KafkaConsumerGroup,
                aMessageParser.KafkaAutoOffsetReset,
                aMessageParser.KafkaClientId,
                connectionString: aMessageParser.KafkaConnectionString,
                saslMechanism: aMessageParser.KafkaSaslMechanism,
                saslUsername: aMessageParser.KafkaSaslUsername,
                saslPassword: aMessageParser.KafkaSaslPassword,
                sslCaLocation: aMessageParser.KafkaSslCaLocation,
                sslKeystoreLocation: aMessageParser.KafkaSslKeystoreLocation,
                sslKeystorePassword: aMessageParser.KafkaSslKeystorePassword
            );
            _topics = aMessageParser.Topics.ToList();
            _seekEarliestTopics = aMessageParser.KafkaSeekEarliestTopics ?? Array.Empty<string>();
            _catchUpConsumeTimeout = aMessageParser.KafkaCatchUpConsumeTimeout > TimeSpan.Zero
                ? aMessageParser.KafkaCatchUpConsumeTimeout
                : TimeSpan.FromSeconds(5);
        }

        public IMessageParser MessageParser => _messageParser;

        public List<CommunicationInterfaceConnectionStatusChangedItem> ConnectionStatus =>
            new List<CommunicationInterfaceConnectionStatusChangedItem>
            {
                new CommunicationInterfaceConnectionStatusChangedItem(_status, "", "")
            };

        public event System.EventHandler<CommunicationInterfaceConnectionChangedEventArgs>? ConnectionStatusChanged;

        private eCommunicationInterfaceStatus _status = eCommunicationInterfaceStatus.Initialized;

        public bool StartInterface()
        {
            try
            {
                _status = eCommunicationInterfaceStatus.Reconnecting;
                _caughtUp = false;
                _sessionCompetitorListsReceived = false;
                _eventListsCaughtUp = false;
                _eventListsSeekHighWatermark = -1;
                _caughtUpUtc = DateTime.MinValue;
                _startupBuffer.Clear();
                _waitingForEventListsCatchUp.Clear();
                _waitingForSessionCompetitorLists.Clear();
                _catchUpHighWatermarks.Clear();

                var builder = new ConsumerBuilder<Ignore, string>(_consumerConfig);
                builder.SetErrorHandler((consumer, e) => Logger.Error("{B7F1D66D-67E4-4C05-96D0-2B45F0E6E2B4}", "Kafka error: " + e.Reason));
                builder.SetLogHandler((consumer, e) => Logger.Trace("{F0E6E1E3-43D9-4B0F-9B34-7B4F7E1C9C69}", $"Kafka log {e.Level}: {e.Message}"));
                builder.SetPartitionsAssignedHandler((consumer, partitions) =>
                {
                    Logger.InfoExt("{5B3D5C4E-3A91-4B1F-8D0E-4E4F8B40F0B1}", "Kafka assigned partitions: " + string.Join(",", partitions));
                    _status = eCommunicationInterfaceStatus.Connected;
                    ConnectionStatusChanged?.Invoke(this, new CommunicationInterfaceConnectionChangedEventArgs(ConnectionStatus, "SwissTiming Kafka"));

                    // Capture partition high-watermarks for catch-up detection.
                    // We then seek to specific offsets (beginning, near end or end) and
                    // buffer all messages until we determine the best starting point.
                    _catchUpHighWatermarks.Clear();

                    var partitionOffsets = new List<TopicPartitionOffset>(partitions.Count);
                    foreach (var tp in partitions)
                    {
                        var isEarliestSeek = _seekEarliestTopics.Contains(tp.Topic, StringComparer.OrdinalIgnoreCase)
                            || _seekLastTopics.Contains(tp.Topic, StringComparer.OrdinalIgnoreCase);

                        WatermarkOffsets? wm = null;
                        if (isEarliestSeek)
                        {
                            // Query watermarks so we know when the consumer reads past this point
                            try
                            {
                                wm = consumer.QueryWatermarkOffsets(tp, TimeSpan.FromSeconds(10));
                                if (wm.High.Value > 0)
                                {
                                    var key = $"{tp.Topic}-{tp.Partition.Value}";
                                    _catchUpHighWatermarks[key] = wm.High.Value;
                                    Logger.InfoExt("{F1A2B3C4-D5E6-7890-ABCD-EF1234567890}", $"Kafka watermark for {tp}: high={wm.High.Value}");
                                }
                            }
                            catch (Exception ex)
                            {
                                Logger.Warn(ex, "{F2B3C4D5-E6F7-8901-BCDE-F12345678901}", $"Failed to query watermark for {tp}");
                            }
                        }

                        if (_seekEarliestTopics.Contains(tp.Topic, StringComparer.OrdinalIgnoreCase))
                        {
                            Logger.InfoExt("{A1B2C3D4-E5F6-7890-ABCD-EF1234567890}", $"Kafka seeking to beginning for {tp}");
                            partitionOffsets.Add(new TopicPartitionOffset(tp, Offset.Beginning));
                        }
                        else if (_seekLastTopics.Contains(tp.Topic, StringComparer.OrdinalIgnoreCase))
                        {
                            // Snapshot topics: start a few messages before the end.
                            try
                            {
                                var watermark = wm ?? consumer.QueryWatermarkOffsets(tp, TimeSpan.FromSeconds(10));
                                var lastOffset = watermark.High.Value > 10 ? watermark.High.Value - 10 : 0; // last 10 msgs
                                Logger.InfoExt("{B2C3D4E5-1234-5678-9ABC-DEF012345678}", $"Kafka seeking to last message for {tp} (offset {lastOffset})");
                                partitionOffsets.Add(new TopicPartitionOffset(tp, new Offset(lastOffset)));
                            }
                            catch (Exception ex)
                            {
                                Logger.Warn(ex, "{C3D4E5F6-2345-6789-ABCD-EF0123456789}", $"Failed to query watermark for {tp}, falling back to latest");
                                partitionOffsets.Add(new TopicPartitionOffset(tp, Offset.End));
                            }
                        }
                        else if (_requiresEventListsCatchUp.Contains(tp.Topic))
                        {
                            // Topics that depend on EventLists catch-up (SessionCompetitorResultLists):
                            // skip replaying old messages and start from the end.
                            Logger.InfoExt("{A2B3C4D5-6789-ABCD-EF01-234567890ABC}", $"Kafka seeking to end for {tp}");
                            partitionOffsets.Add(new TopicPartitionOffset(tp, Offset.End));
                        }
                        else
                        {
                            partitionOffsets.Add(new TopicPartitionOffset(tp, Offset.Unset));
                        }
                    }
                    return partitionOffsets;
                });
                builder.SetPartitionsRevokedHandler((consumer, partitions) =>
                {
                    Logger.DebugExt("{8A3F6A59-6B56-4E85-9F2A-9F50BB4F0A2E}", "Kafka revoked partitions: " + string.Join(",", partitions));
                });

                _consumer = builder.Build();
                _consumer.Subscribe(_topics);

                Logger.DebugExt("{E0F3E2A2-7A9C-4A7E-9C7E-6F4C0E0A4A5C}", "Kafka subscribing to topics: " + string.Join(",", _topics));
                Logger.DebugExt("{C2A1E8AA-7D1C-4B6A-8DA0-52B7B3B52C70}", "Kafka bootstrap servers: " + _consumerConfig.BootstrapServers);

                // Inject initialization messages
                var initMessages = _messageParser.GetInitializationMessages();
                if (initMessages != null && initMessages.Length > 0)
                {
                    _messageReceiver.AddMessagesToQueue(initMessages.ToList());
                }

                var producerConfig = new ProducerConfig
                {
                    BootstrapServers = _consumerConfig.BootstrapServers,
                    SecurityProtocol = _consumerConfig.SecurityProtocol,
                    SaslMechanism = _consumerConfig.SaslMechanism,
                    SaslUsername = _consumerConfig.SaslUsername,
                    SaslPassword = _consumerConfig.SaslPassword,
                    SslCaLocation = _consumerConfig.SslCaLocation,
                    SslKeystoreLocation = _consumerConfig.SslKeystoreLocation,
                    SslKeystorePassword = _consumerConfig.SslKeystorePassword,
                    SslEndpointIdentificationAlgorithm = _consumerConfig.SslEndpointIdentificationAlgorithm,
                    ClientId = _consumerConfig.ClientId
                };

                _producer = new ProducerBuilder<Null, string>(producerConfig).Build();
                _heartbeatTimer = new Timer(SendHeartbeat, null, TimeSpan.Zero, TimeSpan.FromSeconds(15));

                _cts = new CancellationTokenSource();
                _consumerTask = Task.Run(() => ConsumeLoop(_cts.Token));
                return true;
            }
            catch (Exception ex)
            {
                Logger.Error(ex, "{2784C479-4E75-4D5B-B3B2-7A6A4B1A6C9C}", "Error starting SwissTiming Kafka interface");
                _status = eCommunicationInterfaceStatus.ConnectionLost;
                ConnectionStatusChanged?.Invoke(this, new CommunicationInterfaceConnectionChangedEventArgs(ConnectionStatus, "SwissTiming Kafka"));
                return false;
            }
        }

        public void StopInterface()
        {
            if (_heartbeatTimer != null)
            {
                using (var handle = new ManualResetEvent(false))
                {
                    _heartbeatTimer.Dispose(handle);
                    handle.WaitOne();
                }
                _heartbeatTimer = null;
            }
            try
            {
                _cts?.Cancel();
                _consumerTask?.Wait(2000);
                _cts?.Dispose();
                _cts = null;
            }
            catch (Exception ex)
            {
                Logger.Debug(ex, "{3A03C9CC-7DAA-4AA4-8A24-4F8E42B3B8A2}", "Error stopping SwissTiming Kafka interface task");
            }
            try
            {
                _producer?.Dispose();
                _consumer?.Close();
                _consumer?.Dispose();
            }
            catch (Exception ex)
            {
                Logger.Debug(ex, "{3E7B2C7B-0AE8-47D5-A4E0-FA4AE0D7D4A4}", "Error closing SwissTiming Kafka consumer");
            }
            _status = eCommunicationInterfaceStatus.Initialized;
            ConnectionStatusChanged?.Invoke(this, new CommunicationInterfaceConnectionChangedEventArgs(ConnectionStatus, "SwissTiming Kafka"));
        }

        private void ConsumeLoop(CancellationToken token)
        {
            while (!token.IsCancellationRequested)
            {
                try
                {
                    // Azure Event Hubs Kafka endpoint returns null instead of throwing
                    // TryAgainException when a partition is empty, so we can't rely on
                    // that signal to detect catch-up.  Use a timeout-based approach:
                    // if no message arrives within _catchUpConsumeTimeout AND we are
                    // not yet caught up, declare catch-up complete and flush the buffer.
                    // After catch-up, block indefinitely.
                    var result = _caughtUp ? _consumer!.Consume(token) : _consumer!.Consume((int)_catchUpConsumeTimeout.TotalMilliseconds);
                    if (result?.Message == null)
                    {
                        if (!_caughtUp)
                        {
                            // Catch-up timeout expired — no more messages arriving soon
                            FlushStartupBuffer();
                        }
                        LogHeartbeat();
                        continue;
                    }

                    _lastMessageReceivedUtc = DateTime.UtcNow;
                    var messageTime = DateTime.UtcNow;
                    if (result.Message.Timestamp.Type != TimestampType.NotAvailable)
                    {
                        messageTime = result.Message.Timestamp.UtcDateTime;
                    }

                    ProcessOrBufferMessage(result.Topic, result.Message.Value, messageTime, result.TopicPartitionOffset);

                    LogHeartbeat();
                }
                catch (OperationCanceledException)
                {
                    break;
                }
                catch (Exception ex)
                {
                    Logger.Error(ex, "{5A76E0F8-2E41-4B6B-8F8F-9F0DF61F9C8E}", "Error reading SwissTiming Kafka message");
                }
            }
        }

        /// <summary>
        /// During initial Kafka catch-up, buffer ALL messages and wait for the full catch-up
        /// to complete.  After catch-up, we use the time-travel SessionLists selection to
        /// pick the single best session, then dispatch its subsequent messages.
        /// </summary>
        private void ProcessOrBufferMessage(string topic, string value, DateTime messageTime, TopicPartitionOffset? tpo = null)
        {
            if (!_caughtUp)
            {
                _startupBuffer.Add((topic, value, messageTime));

                if (tpo != null && _catchUpHighWatermarks.Count > 0)
                {
                    var key = $"{tpo.Topic}-{tpo.Partition.Value}";
                    if (_catchUpHighWatermarks.TryGetValue(key, out var highWatermark))
                    {
                        var catchUpReached = tpo.Offset.Value + 1 >= highWatermark;
                        if (catchUpReached)
                        {
                            _catchUpHighWatermarks.Remove(key);
                            Logger.InfoExt("{A1B2C3D4-5678-9ABC-DEF0-123456789ABC}", $"Kafka caught up on {tpo.Topic}[{tpo.Partition.Value}] at offset {tpo.Offset.Value} (watermark {highWatermark})");

                            if (_catchUpHighWatermarks.Count == 0)
                            {
                                FlushStartupBuffer();
                            }
                        }
                    }
                }

                return;
            }

            // After main catch-up: some topics must wait for prerequisites.
            // (1) EventLists require SessionCompetitorLists for the active session.
            if (!_sessionCompetitorListsReceived)
            {
                if (_caughtUpUtc != DateTime.MinValue
                    && DateTime.UtcNow - _caughtUpUtc > SessionCompetitorListsTimeout)
                {
                    // Timeout — SessionCompetitorLists not received in time, flush buffer anyway
                    Logger.WarnExt("{E5F6A7B8-C9D0-1234-EF01-234567890ABC}", $"SessionCompetitorLists not received within {SessionCompetitorListsTimeout.TotalSeconds}s, giving up waiting");
                    _sessionCompetitorListsReceived = true;
                    if (_waitingForSessionCompetitorLists.Count > 0)
                    {
                        Logger.DebugExt("{F6A7B8C9-D0E1-2345-F012-34567890ABCD}", $"Kafka flushing {_waitingForSessionCompetitorLists.Count} messages buffered (SessionCompetitorLists timeout)");
                        var buffered = _waitingForSessionCompetitorLists.ToList();
                        _waitingForSessionCompetitorLists.Clear();
                        foreach (var (t, v, m) in buffered)
                            ProcessOrBufferMessage(t, v, m);
                    }
                }
                else if (_requiresSessionCompetitorLists.Contains(topic))
                {
                    _waitingForSessionCompetitorLists.Add((topic, value, messageTime));
                    Logger.DebugExt("{C3D4E5F6-A7B8-9012-CDEF-012345678902}", $"Kafka buffering {topic} (waiting for SessionCompetitorLists)");
                    return;
                }
            }

            // (2) SessionCompetitorResultLists (and similar blocking topics) require EventLists.
            //     Their stage/stroke ordering depends on the EventList having been processed first.
            if (!_eventListsCaughtUp && _requiresEventListsCatchUp.Contains(topic))
            {
                _waitingForEventListsCatchUp.Add((topic, value, messageTime));
                return;
            }

            Dispatch(topic, value, messageTime);

            // Check if this was a SessionCompetitorLists for the ACTIVE session — if so, flush buffered messages
            if (string.Equals(topic, "SessionCompetitorLists", StringComparison.OrdinalIgnoreCase)
                && !_sessionCompetitorListsReceived
                && IsCompetitorListForActiveSession(value))
            {
                _sessionCompetitorListsReceived = true;
                if (_waitingForSessionCompetitorLists.Count > 0)
                {
                    Logger.DebugExt("{D4E5F6A7-B8C9-0123-DEF0-123456789003}", $"Kafka flushing {_waitingForSessionCompetitorLists.Count} messages buffered before active-session SessionCompetitorLists");
                    var buffered = _waitingForSessionCompetitorLists.ToList();
                    _waitingForSessionCompetitorLists.Clear();
                    foreach (var (t, v, m) in buffered)
                        ProcessOrBufferMessage(t, v, m);
                }
            }

            // Check if EventLists catch-up is complete
            if (!_eventListsCaughtUp && string.Equals(topic, "EventLists", StringComparison.OrdinalIgnoreCase)
                && tpo != null && _eventListsSeekHighWatermark > 0
                && tpo.Offset.Value + 1 >= _eventListsSeekHighWatermark)
            {
                _eventListsCaughtUp = true;
                Logger.InfoExt("{A1B2C3D4-5678-ABCD-EF01-234567890DEF}", $"EventLists caught up at offset {tpo.Offset.Value} (watermark {_eventListsSeekHighWatermark}), flushing {_waitingForEventListsCatchUp.Count} buffered results");
                // Flush buffered SessionCompetitorResultLists (and any other EventLists-dependent topics)
                var buffered = _waitingForEventListsCatchUp.ToList();
                _waitingForEventListsCatchUp.Clear();
                foreach (var (t, v, m) in buffered)
                    Dispatch(t, v, m); // dispatch directly — EventLists are already processed
            }
        }

        /// <summary>
        /// Called after the initial Kafka consume has caught up to the high-watermark.
        /// Finds the best SessionLists (prefer ones with an active session, or the
        /// latest if none are active), dispatches it, then processes all other buffered
        /// messages except the SessionLists that precede it.
        /// </summary>
        private void FlushStartupBuffer()
        {
            var bestIndex = FindBestSessionListsIndex();
            _caughtUp = true;
            _caughtUpUtc = DateTime.UtcNow;
            string? sessionListPayload = null;

            if (bestIndex >= 0)
            {
                Logger.InfoExt("{B2C3D4E5-F6A7-8901-BCDE-F12345678901}",
                    $"Kafka caught up: dispatching best SessionLists (index {bestIndex} of {_startupBuffer.Count} buffered messages)");

                // Dispatch the best SessionLists first
                var (bestTopic, bestValue, bestTime) = _startupBuffer[bestIndex];
                sessionListPayload = bestValue;
                Dispatch(bestTopic, bestValue, bestTime);

                // Process all other messages; SessionLists up to the best one are superseded
                for (int i = 0; i < _startupBuffer.Count; i++)
                {
                    if (i <= bestIndex && string.Equals(_startupBuffer[i].Topic, "SessionLists", StringComparison.OrdinalIgnoreCase)) continue;

                    var (topic, value, time) = _startupBuffer[i];
                    ProcessOrBufferMessage(topic, value, time);
                }
            }
            else
            {
                Logger.WarnExt("{B2C3D4E5-F6A7-8901-BCDE-F12345678902}",
                    $"Kafka caught up: no SessionLists found in {_startupBuffer.Count} buffered messages, replaying all");

                // No SessionLists in buffer — replay everything in order
                for (int i = 0; i < _startupBuffer.Count; i++)
                {
                    var (topic, value, time) = _startupBuffer[i];
                    ProcessOrBufferMessage(topic, value, time);
                }
            }

            _startupBuffer.Clear();

            // If we have EventList topics configured, seek them to session start now.
            if (_seekSessionStartTopics.Count > 0 && _consumer != null)
            {
                SeekToSessionStart(sessionListPayload);
            }
        }

        /// <summary>Check if a SessionCompetitorLists JSON is for the active session (forced or detected).</summary>
        private bool IsCompetitorListForActiveSession(string payload)
        {
            var parser = _messageParser as SwissTimingKafkaMessageParser;
            var activeSessionId = parser?.ForcedSessionId;
            if (string.IsNullOrWhiteSpace(activeSessionId))
                activeSessionId = parser?.ActiveSessionId;
            if (string.IsNullOrWhiteSpace(activeSessionId))
                return true; // can't determine — assume yes
            try
            {
                var doc = System.Text.Json.JsonSerializer.Deserialize<SessionCompetitorList>(payload, _seekJsonOptions);
                return doc != null && string.Equals(doc.SessionId.ToString(), activeSessionId, StringComparison.OrdinalIgnoreCase);
            }
            catch { return false; }
        }

        /// <summary>
        /// Finds the index of the best SessionLists to start from.
        /// Priority:
        /// -1. Forced session ID — find the SessionLists that contains it
        /// 0. The most recent SessionLists with a session in ACTIVE state
        /// 1. The most recent SessionLists with ANY sessions (fallback — covers the
        ///    common case where no session is marked ACTIVE yet but all statuses are SCHEDULED
        ///    and the individual session state will change to ACTIVE/CHANGEOVER as they start)
        /// 2. The most recent SessionLists at all (if no session lists have any sessions)
        /// </summary>
        private int FindBestSessionListsIndex()
        {
            var parser = _messageParser as SwissTimingKafkaMessageParser;
            var forcedId = parser?.ForcedSessionId;

            var bestIndex = -1;          // SessionLists with ACTIVE state (or forced match)
            var bestAnySessionsIndex = -1; // SessionLists with ANY sessions (fallback)

            for (int i = _startupBuffer.Count - 1; i >= 0; i--)
            {
                var (topic, value, _) = _startupBuffer[i];
                if (!string.Equals(topic, "SessionLists", StringComparison.OrdinalIgnoreCase))
                    continue;

                try
                {
                    var list = JsonSerializer.Deserialize<SessionList>(value, _seekJsonOptions);
                    if (list?.Items == null || list.Items.Count == 0)
                        continue;

                    if (bestAnySessionsIndex < 0)
                        bestAnySessionsIndex = i; // track the most recent one with sessions

                    // Priority -1: forced session ID — pick the SessionLists containing it directly
                    if (!string.IsNullOrWhiteSpace(forcedId) &&
                        list.Items.Any(s => string.Equals(s.Id, forcedId, StringComparison.OrdinalIgnoreCase)))
                    {
                        bestIndex = i;
                        break; // most recent one with the forced session
                    }

                    // Priority 0: ACTIVE state
                    if (list.Items.Any(s => s.State == KafkaSession.SessionState.Active))
                    {
                        bestIndex = i;
                        break; // most recent ACTIVE session list, stop scanning
                    }
                }
                catch { /* skip unparseable SessionLists */ }
            }

            // Prefer ACTIVE state if found
            if (bestIndex >= 0)
                return bestIndex;

            // Fall back to most recent SessionLists with any sessions
            if (bestAnySessionsIndex >= 0)
                return bestAnySessionsIndex;

            // Last resort: most recent SessionLists at all (even if empty)
            for (int i = _startupBuffer.Count - 1; i >= 0; i--)
            {
                if (string.Equals(_startupBuffer[i].Topic, "SessionLists", StringComparison.OrdinalIgnoreCase))
                    return i;
            }

            return -1;
        }

        /// <summary>
        /// Selects a fallback session from SessionLists when none are ACTIVE.
        /// Priority:
        /// 0. Non-deleted sessions with EstimatedStartTime in the past (pick the most recent)
        /// 1. The last non-deleted session in Scheduled state
        /// Returns null if no session qualifies.
        /// </summary>
        private static KafkaSession? SelectScheduledFallbackSession(List<KafkaSession>? items)
        {
            if (items == null) return null;
            var now = DateTimeOffset.UtcNow;

            KafkaSession? bestPastStart = null;
            KafkaSession? lastScheduled = null;

            foreach (var session in items)
            {
                if (session == null || session.IsDelete) continue;
                if (string.IsNullOrWhiteSpace(session.Id)) continue;

                if (session.State == KafkaSession.SessionState.Scheduled)
                    lastScheduled = session;

                if (session.EstimatedStartTime != default
                    && session.EstimatedStartTime <= now)
                {
                    if (bestPastStart == null || session.EstimatedStartTime > bestPastStart.EstimatedStartTime)
                        bestPastStart = session;
                }
            }

            return bestPastStart ?? lastScheduled;
        }

        /// <summary>
        /// Parse the SessionLists to find the active session start time, then seek
        /// the configured session-start topics (e.g. EventLists) to that offset.
        /// Called after the initial SessionLists replay catch-up. Also queries partition
        /// high-watermarks so we know when EventLists catch-up is complete.
        /// In switch mode (forced session ID), seeks using the forced session's
        /// EstimatedStartTime.
        /// </summary>
        private void SeekToSessionStart(string? sessionListPayload)
        {
            // Determine session start time, preferring SessionStartTimeOverride.
            // Fall back to parsing SessionLists.
            DateTimeOffset? sessionStartTime = _messageParser.SessionStartTimeOverride;

            if (!sessionStartTime.HasValue && sessionListPayload != null)
            {
                try
                {
                    var sessionList = JsonSerializer.Deserialize<SessionList>(sessionListPayload, _seekJsonOptions);
                    var parser = _messageParser as SwissTimingKafkaMessageParser;
                    var forcedId = parser?.ForcedSessionId;

                    // Select the session to seek from:
                    // 1. Forced session ID if configured
                    // 2. ACTIVE session
                    // 3. If neither exists, use the fallback selection.
                    KafkaSession? session = null;
                    if (!string.IsNullOrWhiteSpace(forcedId))
                        session = sessionList?.Items?.FirstOrDefault(s => string.Equals(s.Id, forcedId, StringComparison.OrdinalIgnoreCase));
                    session ??= sessionList?.Items?.FirstOrDefault(s => s.State == KafkaSession.SessionState.Active);
                    session ??= SelectScheduledFallbackSession(sessionList?.Items);

                    if (session != null)
                    {
                        if (session.EstimatedStartTime != default)
                        {
                            sessionStartTime = session.EstimatedStartTime;
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.Warn(ex, "{A2B3C4D5-6789-ABCD-EF01-234567890123}", "Failed to parse SessionList for session start time");
                }
            }

            if (!sessionStartTime.HasValue)
            {
                Logger.WarnExt("{B3C4D5E6-789A-BCDE-F012-345678901234}", "No active session found, not seeking EventLists");
                _eventListsCaughtUp = true; // no session, don't block
                return;
            }

            // Apply lookback: seek this far before the session start time so
            // late-assigned competitions can still find their startlist data.
            var lookback = _messageParser.SessionStartLookback;
            if (lookback < TimeSpan.Zero) lookback = TimeSpan.Zero;
            var seekTime = sessionStartTime.Value - lookback;

            Logger.InfoExt("{C4D5E6F7-89AB-CDEF-0123-456789012345}", $"Kafka seeking session-start topics to {seekTime:O} (session start {sessionStartTime.Value:O}, lookback {lookback})");

            var seeked = false;
            foreach (var tp in _consumer!.Assignment)
            {
                if (!_seekSessionStartTopics.Contains(tp.Topic, StringComparer.OrdinalIgnoreCase))
                    continue;

                try
                {
                    var wm = _consumer.QueryWatermarkOffsets(tp, TimeSpan.FromSeconds(10));
                    var tsTpo = _consumer.OffsetsForTimes(
                        new[] { new TopicPartitionTimestamp(tp, new Timestamp(seekTime)) },
                        TimeSpan.FromSeconds(10))
                        .FirstOrDefault();

                    if (tsTpo != null && tsTpo.Offset != Offset.Unset)
                    {
                        Logger.InfoExt("{D5E6F7A8-9ABC-DEF0-1234-567890123456}", $"Kafka seeking {tp} to session start (offset {tsTpo.Offset}, watermark {wm.High.Value})");
                        _consumer.Seek(tsTpo);
                        // Offset.End: no message since the session start, so nothing to catch up on here.
                        if (tsTpo.Offset != Offset.End)
                        {
                            _eventListsSeekHighWatermark = wm.High.Value;
                            seeked = true;
                        }
                    }
                    else
                    {
                        Logger.InfoExt("{E6F7A8B9-ABCD-EF01-2345-678901234567}", $"Kafka no EventLists found for session start on {tp}");
                    }
                }
                catch (Exception ex)
                {
                    Logger.Warn(ex, "{F7A8B9C0-BCDE-F012-3456-789012345678}", $"Failed to seek {tp} to session start");
                }
            }

            if (!seeked)
            {
                _eventListsCaughtUp = true; // can't determine offset, don't block
            }
        }

        private void Dispatch(string topic, string value, DateTime messageTime)
        {
            var messages = _messageParser.ProcessKafkaMessage(topic, value, messageTime);
            if (messages != null && messages.Length > 0)
            {
                _messageReceiver.AddMessagesToQueue(messages.ToList());
            }
        }

        private void SendHeartbeat(object? state)
        {
            try
            {
                var payload = new HeartBeat
                {
                    ClientId = _messageParser.KafkaClientId,
                    Timestamp = DateTimeOffset.UtcNow
                };
                var json = JsonSerializer.Serialize(payload);
                _producer?.Produce("HeartBeats", new Message<Null, string> { Value = json });
            }
            catch (Exception ex)
            {
                Logger.Debug(ex, "{7C4E2B1A-9F3D-4E8C-A6B5-2D1F0E3A4C5B}", "Error sending Kafka heartbeat");
            }
        }

        private void LogHeartbeat()
        {
            var now = DateTime.UtcNow;
            if (_lastHeartbeatLogUtc == DateTime.MinValue || (now - _lastHeartbeatLogUtc).TotalSeconds >= 30)
            {
                var lastSeen = _lastMessageReceivedUtc == DateTime.MinValue
                    ? "never"
                    : _lastMessageReceivedUtc.ToString("O");
                Logger.DebugExt("{6B2AFB0E-4C6D-4210-AFC9-50CE3627E0D1}", "Kafka connected, last message at " + lastSeen);
                _lastHeartbeatLogUtc = now;
            }
        }

        private static ConsumerConfig BuildConsumerConfig(string bootstrapServers, string? consumerGroup, string? autoOffsetResetValue, string clientId, string? connectionString, string? saslMechanism, string? saslUsername, string? saslPassword, string? sslCaLocation, string? sslKeystoreLocation, string? sslKeystorePassword)
        {
            var config = new ConsumerConfig
            {
                BootstrapServers = bootstrapServers,
                GroupId = consumerGroup,
                AutoOffsetReset = ParseAutoOffsetReset(string.IsNullOrWhiteSpace(autoOffsetResetValue) ? "earliest" : autoOffsetResetValue!),
                EnableAutoCommit = true
            };

            if (IsAzureEventHubsHost(bootstrapServers))
            {
                if (!string.IsNullOrWhiteSpace(connectionString))
                {
                    // Normalize: strip carriage returns and newlines that break SASL username format.
                    connectionString = connectionString!.Replace("\r", "").Replace("\n", "").Trim();

                    // Azure Event Hubs Kafka endpoint: PLAIN over TLS, username fixed to "$ConnectionString"
                    config.SecurityProtocol = SecurityProtocol.SaslSsl;
                    config.SaslMechanism = SaslMechanism.Plain;
                    config.SaslUsername = "$ConnectionString";
                    config.SaslPassword = connectionString;

                    // Keep idle connections alive.
                    config.SocketKeepaliveEnable = true;

                    // Refresh metadata every 3 minutes so the client learns about
                    // leader re-assignments within one metadata cycle.
                    config.MetadataMaxAgeMs = 180_000;
                }
            }
            else if (!string.IsNullOrWhiteSpace(saslUsername) && !string.IsNullOrWhiteSpace(saslPassword))
            {
                config.SecurityProtocol = SecurityProtocol.SaslSsl;
                config.SaslMechanism = ParseSaslMechanism(saslMechanism);
                config.SaslUsername = saslUsername;
                config.SaslPassword = saslPassword;
                // SwissTiming host may not support TLS SNI — disable hostname verification.
                // CA/keystore certs remain for mTLS client authentication.
                config.SslEndpointIdentificationAlgorithm = SslEndpointIdentificationAlgorithm.None;

                if (!string.IsNullOrWhiteSpace(sslCaLocation))
                {
                    config.SslCaLocation = NormalizePath(sslCaLocation);
                }

                if (!string.IsNullOrWhiteSpace(sslKeystoreLocation))
                {
                    config.SslKeystoreLocation = NormalizePath(sslKeystoreLocation);
                }

                if (!string.IsNullOrWhiteSpace(sslKeystorePassword))
                {
                    config.SslKeystorePassword = sslKeystorePassword;
                }
            }

            config.ClientId = clientId;
            return config;
        }

        private static bool IsAzureEventHubsHost(string bootstrapServers)
        {
            if (string.IsNullOrWhiteSpace(bootstrapServers))
                return false;
            var first = bootstrapServers.Split(',')[0].Trim();
            var portIndex = first.LastIndexOf(':');
            var hostPart = portIndex >= 0 ? first[..portIndex] : first;
            return hostPart.EndsWith(".servicebus.windows.net", StringComparison.OrdinalIgnoreCase);
        }

        private static string NormalizePath(string path)
        {
            return path?.Trim().Replace('/', Path.DirectorySeparatorChar);
        }

        private static SaslMechanism ParseSaslMechanism(string? value)
        {
            if (string.IsNullOrWhiteSpace(value))
                return SaslMechanism.ScramSha512;
            if (string.Equals(value, "PLAIN", StringComparison.OrdinalIgnoreCase))
                return SaslMechanism.Plain;
            if (string.Equals(value, "SCRAM-SHA-256", StringComparison.OrdinalIgnoreCase))
                return SaslMechanism.ScramSha256;
            return SaslMechanism.ScramSha512;
        }

        private static AutoOffsetReset ParseAutoOffsetReset(string value)
        {
            if (string.Equals(value, "latest", StringComparison.OrdinalIgnoreCase))
                return AutoOffsetReset.Latest;
            return AutoOffsetReset.Earliest;
        }
    }
}
