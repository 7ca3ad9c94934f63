/*
 * Turns timing records of the form time|hub|method|json into timing messages: heartbeats, lap and
 * sector crossings, pit events, tyre, weather and race-control messages. Live sockets, Chrome CDP
 * data, database streams and text files all pass through ProcessWebSocketData, which emits the raw
 * record and dispatches on the method name. Handlers share per-session state held in fields: the
 * clock-derived session time, the driver list, and per-car dictionaries that stop laps and sectors
 * being reported twice. A new series or session name in a timing page resets that state and
 * announces the event, the session and a default track before any car data. Records must arrive in
 * time order, because session start, pit transitions and lap increments are found by comparing
 * each record with earlier ones.
 */
using System.Globalization;
using System.Text;
using System.Text.Json;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.Core.Definitions.Communication;
using BrivoVik.Core.Definitions.Communication.Implementation.Messages;
using BrivoVik.Core.Definitions.Communication.Messages;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using GalveZa.Core.Definitions.Communication.Messages;
using NLog;
using System.Text.RegularExpressions;
using System.Runtime.CompilerServices;

namespace BrivoVik.Core.CS.CommunicationInterfaces
{
    /// <summary>
    /// The identifier in the attribute is the same value that PROTOCOL_ID parses. Every parsing
    /// entry point of the class sends its input through ProcessWebSocketData, so live, replay and
    /// text sources yield the same messages for the same records.
    /// </summary>
    [TSMessageParser(
        sId: "{538575A5-C35B-498F-A6FD-D0EE84413D51}",
        sTypeName: "F2/F3 Signalr",
        sMessageVersion: "1.0.0"
    )]
    public class F2F3SignalrMessageProcessor : ISignalrMessageParser, IMessageParser, IDatabaseReplayTSMessageParser, IReplayTSMessageParser, ITextReplayTSMessageParser, IChromeCDPMessageParser
    {
        public event EventHandler<SendDataToServerEventArgs> SendDataToServer;

        private ExtendedLogger _logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();
        
        /// <summary>
        /// Only meeting-details records set this name. Unlike the other session fields it survives
        /// ResetAllVariables, so it stays in force across session changes until new meeting details
        /// arrive.
        /// </summary>
        private string _eventName = "";
        private string _sessionName = "";
        
        protected virtual Guid PROTOCOL_ID { get; } = Guid.Parse(input: "538575A5-C35B-498F-A6FD-D0EE84413D51");
        
        /// <summary>
        /// Drivers are found by car number. GetOrCreateDriver creates each entry once per session,
        /// and the entry holds the pit flag and current compound that pit and tyre handling compare
        /// against.
        /// </summary>
        private List<FOMDriver> _drivers = new List<FOMDriver>();
        private string _serie = "";
        /// <summary>
        /// double.MaxValue marks that no clock reading has been seen yet. HandleSessionTimeUpdate
        /// needs one real earlier reading before it can see the countdown begin. Flag, race-control
        /// and lap heartbeats pass this last reading on as their remaining time.
        /// </summary>
        private double _previousTimeRemaining = Double.MaxValue;
        /// <summary>
        /// Time remaining at the moment the countdown began; session time is this value minus the
        /// current time remaining.
        /// </summary>
        private double _initialTimeRemaining = Double.MaxValue;
        private bool _sessionStarted = false;
        /// <summary>
        /// Record time at which the session started. It is derived once, as record time minus
        /// session time, and GetTimeOfDay adds session times to it.
        /// </summary>
        private double? _sessionStartedEpochTime = null;
        /// <summary>
        /// For each car, the NumberOfLaps value last reported in a lap crossing; a new crossing is
        /// sent only when the count rises.
        /// </summary>
        private readonly Dictionary<string, int> _lastLapSent = new Dictionary<string, int>();
        /// <summary>
        /// For each car, the last lap number read from a track-limits deletion text. A later
        /// next-lap deletion that names no lap is numbered from it.
        /// </summary>
        private readonly Dictionary<string, int> _lastParsedLapNumberByCar = new Dictionary<string, int>();
        /// <summary>
        /// For each car, the lap key SendSectorMessages is currently filling and the sector ids
        /// already emitted for it; a different lap key starts a fresh set.
        /// </summary>
        private readonly Dictionary<string, (int LapNumber, HashSet<int> SectorsSent)> _lastSectorsSent = new Dictionary<string, (int LapNumber, HashSet<int> SectorsSent)>();
        
        /// <summary>
        /// Elapsed session seconds derived from the countdown clock. It stays 0 until the start is
        /// detected, and it is the fallback wherever a timing line carries no race time.
        /// </summary>
        private double _sessionTime = 0;
        /// <summary>
        /// Time value of the most recent record, stored before any handler runs.
        /// </summary>
        private double _timeOfDay = 0;
        
        /// <summary>
        /// Compounds configured for the event. When exactly two are listed, a pit exit switches a
        /// car to the one it was not using.
        /// </summary>
        private List<string> _availableTyreCompounds = new List<string>();
        /// <summary>
        /// Maps car number to compound, filled from configuration and from tyre-type records; read
        /// when a driver is first created.
        /// </summary>
        private Dictionary<string, string> _startingTyresByCar = new Dictionary<string, string>();
        
        /// <summary>
        /// Matches race-control texts such as CAR 7 (ABC) TIME 1:32.456 DELETED - TRACK LIMITS AT
        /// TURN 4 LAP 12 14:05:10. It captures car, tla, laptime and turn, plus the optional lap,
        /// bracketed note and time-of-day groups, and ignores letter case.
        /// </summary>
        private static readonly Regex TrackLimitsDeletedRegex = new Regex(
            pattern: @"CAR\s+(?<car>\d+)\s*\((?<tla>[^)]+)\)\s*TIME\s+(?<laptime>[0-9:\.]+)\s+DELETED\s*-\s*TRACK\s+LIMITS\s+AT\s+TURN\s+(?<turn>\d+)(?:\s+LAP\s+(?<lap>\d+))?(?:\s+\((?<next>[^)]+)\))?(?:\s+(?<tod>\d{1,2}:\d{2}:\d{2}))?",
            options: RegexOptions.IgnoreCase | RegexOptions.Compiled);

        /// <summary>
        /// When set, entering the pit lane also counts as crossing the start/finish line, and it
        /// changes where sector handling emits lap results.
        /// </summary>
        private bool _sFAtPitIn;
        
        /// <summary>
        /// Reads the connection options once. Keys are compared exactly, so any key other than the
        /// two recognised names, with a non-empty value, is taken as a car number mapped to a
        /// starting compound.
        /// </summary>
        public F2F3SignalrMessageProcessor(BaseCommunicationInterfaceOptions aConnectionOptions)
        {
            foreach (KeyValuePair<string, string> currentData in aConnectionOptions.AdditionalConnectionInformation)
            {
                switch (currentData.Key)
                {
                    case "SF At Pit In":
                        // Only the text true, in any letter case, enables the option; any other
                        // value disables it.
                        _sFAtPitIn = String.Equals(a: currentData.Value, b: "true", comparisonType: StringComparison.OrdinalIgnoreCase);
                        break;
                    
                    case "Available Tyre Compounds":
                        if (String.IsNullOrEmpty(value: currentData.Value))
                            break;
                    
                        // For example, Soft; Hard becomes [Soft, Hard]. Empty pieces are dropped
                        // before trimming, so a piece made only of spaces remains as an empty
                        // string.
                        _availableTyreCompounds = currentData.Value.Split(separator: [';'], options: StringSplitOptions.RemoveEmptyEntries)
                            .Select(selector: x => x.Trim())
                            .ToList();
                        break;
                    
                    default:
                        // Check if this is a car number -> tyre mapping
                        if (!String.IsNullOrEmpty(value: currentData.Key) && !String.IsNullOrEmpty(value: currentData.Value))
                        {
                            // A later duplicate key overwrites the earlier compound.
                            _startingTyresByCar[currentData.Key] = currentData.Value;
                        }
                        break;
                }
            }
        }
        
        /// <summary>
        /// Returns the index of the first message that shows cars being timed: a line crossing, a
        /// sector crossing with positive session time, or a speed-trap crossing. Messages before
        /// that index come before the session and can be skipped. If no message qualifies, the list
        /// count is returned, and an empty list gives 0.
        /// </summary>
        public int FastForwardToBeginningOfSession(List<BaseTimingMessage> completeMessageList)
        {
            int i;
            for (i = 0; i < completeMessageList.Count; i++)
            {
                // As soon as we see a time crossing message, we stop
                if (completeMessageList[index: i] is BasicTimeCrossingMessage)
                    break;

                // Or if we read a sector message on a track which doesn't have speed filters
                if (completeMessageList[index: i] is AdvSectorTimeLineCrossing { SessionTime: > 0 } || completeMessageList[index: i] is SpeedTrapCrossingMessage)
                    break;
            }

            return i;
        }
        
        /// <summary>
        /// Processes a complete FOM data stream file and returns the list of messages
        /// It will be called by the user when he asks to replay a specific event
        /// </summary>
        /// <param name="streamData">The stream data</param>
        /// <returns>The list of messages</returns>
        public BaseTimingMessage[] ProcessDatabaseStream(string streamData, string socketID)
        {
            // Return
            List<BaseTimingMessage> returnList = new List<BaseTimingMessage>();

            // The whole stream is handled as one record and session state is not reset beforehand,
            // so state from earlier calls carries over. socketID is not read.
            BaseTimingMessage[] messages = ProcessWebSocketData(topic: "", data: streamData);
            if (messages is { Length: > 0 })
                returnList.AddRange(collection: messages);

            return returnList.ToArray();
        }
        
        /// <summary>
        /// No priming messages are supplied; all output comes from records.
        /// </summary>
        public BaseTimingMessage[] GetInitializationMessages()
        {
            return [];
        }
        
        public void HandleSocketConnectionEnded()
        {
            // NOT USED
        }

        public void HandleSocketConnectionMade()
        {
            // NOT USED
        }
        
        /// <summary>
        /// Clears everything tied to one session so the next session detects its start afresh.
        /// _eventName, the configured compounds, the starting tyres, _timeOfDay and the SF option
        /// are kept.
        /// </summary>
        private void ResetAllVariables()
        {
            _sessionName = "";
            _drivers = new List<FOMDriver>();
            _serie = "";
            _previousTimeRemaining = double.MaxValue;
            _initialTimeRemaining = double.MaxValue;
            _sessionStarted = false;
            _sessionStartedEpochTime = null;
            _lastLapSent.Clear();
            _lastParsedLapNumberByCar.Clear();
            _lastSectorsSent.Clear();
            _sessionTime = 0;
        }
        
        /// <summary>
        /// Builds the event name as Title - Venue, so Spring Cup and Hilltop give Spring Cup -
        /// Hilltop. A blank venue leaves the title alone, and a missing title becomes Unknown
        /// Event. No message is emitted here; the name is used at the next session change.
        /// </summary>
        private void HandleEventMessageFromMeetingDetails(JsonElement meetingDetails, double messageTime)
        {
            string title = meetingDetails.TryGetProperty(propertyName: "Title", value: out JsonElement titleProp)
                ? titleProp.GetString()
                : "Unknown Event";
            string venue = meetingDetails.TryGetProperty(propertyName: "Venue", value: out JsonElement venueProp)
                ? venueProp.GetString()
                : "";

            string eventName = string.IsNullOrWhiteSpace(value: venue) ? title : $"{title} - {venue}";

            _eventName = eventName;
        }
        public BaseTimingMessage[] ParseFile(string aFilePath)
        {
            // Reset first so that state from an earlier file or stream cannot leak into this
            // replay.
            ResetAllVariables();
            
            // Read all lines of the file
            string[] lines = File.ReadAllLines(path: aFilePath);
            
            // Return
            List<BaseTimingMessage> returnList = new List<BaseTimingMessage>();

            // Process each line as a separate message
            foreach (string line in lines)
            {
                // Each line must be one complete record; lines that do not parse add nothing.
                BaseTimingMessage[] messages = ProcessWebSocketData(topic: "", data: line);
                if (messages is { Length: > 0 })
                    returnList.AddRange(collection: messages);
            }

            return returnList.ToArray();
        }

        /// <summary>
        /// Core entry point for every source. A record such as
        /// 12.5|page1hub|timingDataPageUpdate|[...] must split into exactly four parts and start
        /// with a time that parses as an invariant-culture number; otherwise an empty array is
        /// returned. JSON that itself contains a | therefore yields nothing.
        /// </summary>
        public BaseTimingMessage[] ProcessWebSocketData(string topic, object data)
        {
            List<BaseTimingMessage> retVal = new List<BaseTimingMessage>();

            // Expected format: "<time>|<hub key>|<method>|<data>"

            if (data is not string messageData)
                return retVal.ToArray();

            string[] parts = messageData.Split(separator: '|');
            if (parts.Length != 4 || !double.TryParse(s: parts[0], style: NumberStyles.Float, provider: CultureInfo.InvariantCulture, result: out double messageTime))
                return retVal.ToArray();

            string hubKey = parts[1];
            string method = parts[2];
            string json = parts[3];

            // For any well-formed record the raw text comes first in the output, even when the
            // method has no handler.
            retVal.Add(item: new RawTextMessage(messageData));

            // Stored before dispatch because the handlers stamp their messages with this value.
            _timeOfDay = messageTime;
            
            // Method names are compared exactly. Methods without a case, such as clocksUpdate or
            // bestSectorsUpdate, produce only the raw message.
            switch (method)
            {
                case "sessionTimeUpdate":
                    retVal.AddRange(collection: HandleSessionTimeUpdate(json: json, epochTime: messageTime));
                    break;

                case "meetingDetailsUpdate":
                    // Meeting details only update the stored event name and add nothing to the
                    // output.
                    HandleMeetingDetailsUpdate(json: json, epochTime: messageTime);
                    break;

                case "timingDataPageUpdate":
                    // Timing pages are taken only from the page1hub stream, compared ignoring
                    // case. GetExpectedMethodsPerHub also subscribes Page5Hub to this method, and
                    // that copy is dropped here.
                    if (!string.Equals(a: hubKey, b: "page1hub", comparisonType: StringComparison.OrdinalIgnoreCase))
                        break;
                    retVal.AddRange(collection: HandleTimingDataPageUpdate(message: json, epochTime: messageTime));
                    break;

                case "flagsUpdate":
                    retVal.AddRange(collection: HandleFlagsUpdate(json: json, epochTime: messageTime));
                    break;

                case "page5RaceControlMessagesUpdate":
                    // Race-control messages are read only from page5hub.
                    if (!string.Equals(a: hubKey, b: "page5hub", comparisonType: StringComparison.OrdinalIgnoreCase))
                        break;
                    retVal.AddRange(collection: HandlePage5RaceControlMessagesUpdate(json: json, epochTime: messageTime));
                    break;

                case "weatherDataUpdate":
                    retVal.AddRange(collection: HandleWeatherDataUpdate(json: json, epochTime: messageTime));
                    break;

                case "tyreTypesUpdate":
                    // Tyre types are accepted from any hub.
                    retVal.AddRange(collection: HandleTyreTypesUpdate(json: json));
                    break;
            }

            return retVal.ToArray();
        }
        
        /// <summary>
        /// Derives session time from the countdown in the first array element's TimeRemaining. Take
        /// readings 3600, 3600, 3599, with record time 5000 at the third. The first reading only
        /// sets the previous value, and the second is not lower. The third is lower, so the initial
        /// value becomes 3600, session time becomes 1 and the start epoch 4999. Heartbeats are
        /// emitted only from that point.
        /// </summary>
        private List<BaseTimingMessage> HandleSessionTimeUpdate(string json, double epochTime)
        {
            List<BaseTimingMessage> messages = [];

            JsonDocument doc = JsonDocument.Parse(json: json);

            if (doc.RootElement.ValueKind != JsonValueKind.Array || doc.RootElement.GetArrayLength() == 0)
                return messages;

            JsonElement cHeartbeatInfo = doc.RootElement[index: 0];

            if (!cHeartbeatInfo.TryGetProperty(propertyName: "TimeRemaining", value: out JsonElement tr))
                return messages;

            // ToString gives the text of a string value or the raw text of a number, which
            // LapTimeStrings.ConvertTimeStringToDouble then converts.
            string timeRemaining = tr.ToString();

            double thisTimeRemaining = LapTimeStrings.ConvertTimeStringToDouble(strTime: timeRemaining);

            // Detect session start: time remaining decreases for the first time
            if (thisTimeRemaining < _previousTimeRemaining && !_sessionStarted && _previousTimeRemaining != double.MaxValue)
            {
                // The previous reading, not the current one, becomes the start value, so the first
                // drop in the clock already counts as elapsed session time.
                _initialTimeRemaining = _previousTimeRemaining;
                _sessionStarted = true;
            }

            if (_sessionStarted)
            {
                // Session time is recomputed from the fixed initial value on every reading, so a
                // rising clock makes it go down rather than stall.
                _sessionTime = _initialTimeRemaining - thisTimeRemaining;
                
                // Store the first session epoch time
                if (_sessionStartedEpochTime == null)
                {
                    _sessionStartedEpochTime = _timeOfDay - _sessionTime;
                }
                
                // Track status is left Unknown here; status changes come from flag and
                // race-control records.
                HeartbeatMessage heartbeatMessage = new HeartbeatMessage(
                    eTrackStatus.Unknown,
                    -1,
                    thisTimeRemaining,
                    _sessionTime,
                    _timeOfDay
                );
                messages.Add(item: heartbeatMessage);
            }

            // Updated on every reading, including those before the start, so the next comparison
            // uses the latest value.
            _previousTimeRemaining = thisTimeRemaining;

            return messages;
        }

        /// <summary>
        /// Emits one heartbeat for each array entry with a non-empty Value. Unlike the race-control
        /// path, values that map to the yellow default are still sent. Each heartbeat reuses the
        /// last clock reading, the session time and the record time, not the entry's own Timestamp.
        /// </summary>
        private BaseTimingMessage[] HandleFlagsUpdate(string json, double epochTime)
        {
            List<BaseTimingMessage> messages = new List<BaseTimingMessage>();

            using JsonDocument doc = JsonDocument.Parse(json: json);
            // Flags payload is an array of lap contexts: [{LapNumber, Value, Colour, Timestamp}, ...]
            if (doc.RootElement.ValueKind != JsonValueKind.Array)
                return messages.ToArray();

            foreach (JsonElement flagContext in doc.RootElement.EnumerateArray())
            {
                // Extract just the Value field to determine track status
                if (!flagContext.TryGetProperty(propertyName: "Value", value: out JsonElement valueProp))
                    continue;

                string flagValue = valueProp.GetString();

                // Skip empty flag values
                if (string.IsNullOrEmpty(value: flagValue))
                    continue;

                eTrackStatus trackStatus = GetTrackStatusFromFlag(flagValue: flagValue);

                HeartbeatMessage heartbeatMessage = new HeartbeatMessage(
                    trackStatus,
                    -1,
                    _previousTimeRemaining,
                    _sessionTime,
                    _timeOfDay
                );
                messages.Add(item: heartbeatMessage);
            }

            return messages.ToArray();
        }

        /// <summary>
        /// Matching ignores case through ToUpperInvariant. Any value not listed becomes YellowFlag,
        /// which ParseMessageElement treats as the default and does not report. Callers pass only
        /// non-empty values.
        /// </summary>
        private eTrackStatus GetTrackStatusFromFlag(string flagValue)
        {
            switch (flagValue.ToUpperInvariant())
            {
                case "NONE":
                    return eTrackStatus.GreenFlagNormalSpeedRacing;
                case "SUSPENDRACE":
                    return eTrackStatus.YellowFlagsOnTrackDoublefile; // Actually a red flag, but this value has no hex colour...?
                case "REDFLAGDISPLAYSTATIC":
                    return eTrackStatus.YellowFlagsOnTrackDoublefile; // Actually a red flag, but this value has no hex colour...?
                case "RESUMERACE":
                    return eTrackStatus.GreenFlagNormalSpeedRacing;
                case "REDFLAGDISPLAYOFF":
                    return eTrackStatus.GreenFlagNormalSpeedRacing;
                case "CHEQUERED":
                    return eTrackStatus.Chequered;
                default:
                    return eTrackStatus.YellowFlag;
            }
        }

        /// <summary>
        /// Accepts a flat array of message objects or an array of arrays, one level deep; any other
        /// root yields no messages.
        /// </summary>
        private BaseTimingMessage[] HandleRaceControlMessageUpdate(string json, double epochTime)
        {
            // Return
            List<BaseTimingMessage> messages = new List<BaseTimingMessage>();

            using JsonDocument doc = JsonDocument.Parse(json: json);
            if (doc.RootElement.ValueKind != JsonValueKind.Array)
                return messages.ToArray();

            foreach (JsonElement item in doc.RootElement.EnumerateArray())
            {
                // Some payloads may wrap each message as arrays (Value/Timestamp/RacingNumber/Flag)
                if (item.ValueKind == JsonValueKind.Array)
                {
                    foreach (JsonElement msgElement in item.EnumerateArray())
                    {
                        ParseMessageElement(messages: messages, msgElement: msgElement, epochTime: epochTime);
                    }
                }
                else
                {
                    ParseMessageElement(messages: messages, msgElement: item, epochTime: epochTime);
                }
            }

            return messages.ToArray();
        }

        /// <summary>
        /// Reads only the entries whose Messages property is an array; other entries, and a root
        /// that is not an array, are skipped.
        /// </summary>
        private BaseTimingMessage[] HandlePage5RaceControlMessagesUpdate(string json, double epochTime)
        {
            // Return
            List<BaseTimingMessage> messages = new List<BaseTimingMessage>();

            using JsonDocument doc = JsonDocument.Parse(json: json);
            if (doc.RootElement.ValueKind != JsonValueKind.Array)
                return messages.ToArray();

            foreach (JsonElement contextElement in doc.RootElement.EnumerateArray())
            {
                // Page5 format: Array of objects, each with "Messages" array
                if (!contextElement.TryGetProperty(propertyName: "Messages", value: out JsonElement messagesProp))
                    continue;

                if (messagesProp.ValueKind != JsonValueKind.Array)
                    continue;

                foreach (JsonElement msgElement in messagesProp.EnumerateArray())
                {
                    ParseMessageElement(messages: messages, msgElement: msgElement, epochTime: epochTime);
                }
            }

            return messages.ToArray();
        }

        /// <summary>
        /// Turns one race-control message into up to four outputs, in this order: an optional flag
        /// heartbeat, the general message, and any track-limits warning and deleted lap derived
        /// from its text. An entry with an empty or missing Value produces nothing, even if it
        /// carries a flag.
        /// </summary>
        private void ParseMessageElement(List<BaseTimingMessage> messages, JsonElement msgElement, double epochTime)
        {
            string msgText = msgElement.TryGetProperty(propertyName: "Value", value: out JsonElement voProp) ? (voProp.GetString() ?? "") : "";

            if (string.IsNullOrEmpty(value: msgText))
                return;

            // A Timestamp that parses as a time span, for example 14:03:27, gives 50607 seconds of
            // day; without one, the record time stands in.
            string timeStr = msgElement.TryGetProperty(propertyName: "Timestamp", value: out JsonElement tsProp) ? tsProp.GetString()?.Trim() : null;
            TimeSpan? timeOfDay = null;
            double messageTimeOfDaySeconds = epochTime;
            if (!string.IsNullOrEmpty(value: timeStr) && TimeSpan.TryParse(input: timeStr, formatProvider: CultureInfo.InvariantCulture, result: out TimeSpan tsval))
            {
                timeOfDay = tsval;
                messageTimeOfDaySeconds = tsval.TotalSeconds;
            }

            // If message contains a flag change, emit a HeartbeatMessage first
            if (msgElement.TryGetProperty(propertyName: "Flag", value: out JsonElement flagProp))
            {
                string flagValue = flagProp.GetString();
                if (!string.IsNullOrEmpty(value: flagValue))
                {
                    // Unrecognised flags also map to YellowFlag, so a flag produces a heartbeat
                    // only when it is one of the listed values.
                    eTrackStatus trackStatus = GetTrackStatusFromFlag(flagValue: flagValue);
                    if (trackStatus != eTrackStatus.YellowFlag) // Only emit if it's not the default
                    {
                        HeartbeatMessage heartbeatMessage = new HeartbeatMessage(
                            trackStatus,
                            -1,
                            _previousTimeRemaining,
                            _sessionTime,
                            _timeOfDay
                        );
                        messages.Add(item: heartbeatMessage);
                    }
                }
            }

            GeneralRaceControlMessage raceControlMessage = new GeneralRaceControlMessage(
                msgText,
                _sessionTime,
                messageTimeOfDaySeconds
            );
            messages.Add(item: raceControlMessage);

            // Estimated time of day at which the session began: 50607 seconds of day and 1200
            // seconds of session time put the start at 49407.
            double sessionStartSessionSeconds = messageTimeOfDaySeconds - _sessionTime;
            messages.AddRange(collection: CreateTrackLimitsDeletedMessages(messageText: msgText, timeOfDaySeconds: messageTimeOfDaySeconds, timeOfDay: timeOfDay, sessionStartSeconds: sessionStartSessionSeconds));
        }

        /// <summary>
        /// Lazy iterator, so its update to _lastParsedLapNumberByCar happens only when the caller
        /// enumerates it, which AddRange in ParseMessageElement does at once. Texts that do not
        /// match, or that lack a car or a turn, yield nothing.
        /// </summary>
        private IEnumerable<BaseTimingMessage> CreateTrackLimitsDeletedMessages(string messageText, double timeOfDaySeconds, TimeSpan? timeOfDay, double sessionStartSeconds)
        {
            Match match = TrackLimitsDeletedRegex.Match(input: messageText);
            if (!match.Success)
                yield break;

            string carId = match.Groups[groupname: "car"].Value;
            string turn = match.Groups[groupname: "turn"].Value;
            if (string.IsNullOrWhiteSpace(value: carId) || string.IsNullOrWhiteSpace(value: turn))
                yield break;

            string todString = match.Groups[groupname: "tod"].Value;
            // A time inside the text overrides the message Timestamp, both as seconds and as the
            // time span used for the deleted lap.
            if (!string.IsNullOrWhiteSpace(value: todString) && TimeSpan.TryParse(input: todString, formatProvider: CultureInfo.InvariantCulture, result: out TimeSpan parsedTod))
            {
                timeOfDay = parsedTod;
                timeOfDaySeconds = parsedTod.TotalSeconds;
            }

            double? messageSessionTime = null;

            // A session start above 86400, the seconds in one day, cannot be measured against a
            // time of day below it, so session time is left unknown in that case. Otherwise 50710
            // with a start of 49407 puts the message at 1303. A negative, NaN or infinite result
            // is discarded too.
            if (!(sessionStartSeconds > 86400 && timeOfDaySeconds < 86400))
            {
                messageSessionTime = timeOfDaySeconds - sessionStartSeconds;
                if (double.IsNaN(d: messageSessionTime.Value) || double.IsInfinity(d: messageSessionTime.Value) || messageSessionTime.Value < 0)
                    messageSessionTime = null;
            }

            // An unknown message time falls back to the clock-derived session time.
            double eventSessionTime = messageSessionTime ?? _sessionTime;

            double lapDelta = LapTimeStrings.ConvertTimeStringToDouble(strTime: match.Groups[groupname: "laptime"].Value);
            // A bracketed note containing NEXT, such as (NEXT LAP), means the deletion applies to
            // the following lap. The converted lap time is then added to the session time and no
            // warning is raised.
            bool isNext = match.Groups[groupname: "next"].Success && match.Groups[groupname: "next"].Value.IndexOf(value: "NEXT", comparisonType: StringComparison.OrdinalIgnoreCase) >= 0;
            if (isNext && lapDelta > 0)
                eventSessionTime += lapDelta;

            int lapNumber = 0;
            // An explicit lap number wins and is remembered for the car. A next-lap deletion
            // without one uses the remembered lap plus one, so 12 gives 13; otherwise the lap
            // stays 0.
            if (int.TryParse(s: match.Groups[groupname: "lap"].Value, out int parsedLap))
            {
                lapNumber = parsedLap;
                _lastParsedLapNumberByCar[key: carId] = parsedLap;
            }
            else if (isNext && _lastParsedLapNumberByCar.TryGetValue(key: carId, out int lastLap))
            {
                lapNumber = lastLap + 1;
            }

            // The warning is raised only for current-lap deletions; next-lap deletions emit only
            // the deleted lap.
            if (!isNext)
            {
                yield return new TrackLimitsWarningMessage(
                    carId,
                    eventSessionTime,
                    timeOfDaySeconds,
                    turn,
                    "TLW",
                    string.Empty);
            }

            // The time of day is placed on the current local date of the running machine; with no
            // time at all, the deleted lap carries DateTime.MinValue.
            DateTime timeOfDayDateTime = timeOfDay.HasValue
                ? DateTime.Today.Add(value: timeOfDay.Value)
                : DateTime.MinValue;

            yield return new DeletedLapMessage(
                carId,
                lapNumber,
                timeOfDayDateTime,
                eventSessionTime);
        }

        /// <summary>
        /// Records each car's compound from flat or nested arrays of objects. Entries lacking
        /// RacingNumber or Compound, or whose compound is UNKNOWN in any letter case, are skipped.
        /// A car not yet in the driver list only gets the stored value, which GetOrCreateDriver
        /// applies when the car first appears; a known car is updated and announced at once.
        /// </summary>
        private List<BaseTimingMessage> HandleTyreTypesUpdate(string json)
        {
            List<BaseTimingMessage> messages = new List<BaseTimingMessage>();

            using JsonDocument doc = JsonDocument.Parse(json: json);

            if (doc.RootElement.ValueKind != JsonValueKind.Array)
                return messages;

            // Handle both nested and non-nested formats
            foreach (JsonElement item in doc.RootElement.EnumerateArray())
            {
                IEnumerable<JsonElement> entries = item.ValueKind == JsonValueKind.Array
                    ? item.EnumerateArray()
                    : [item];

                foreach (JsonElement element in entries)
                {
                    if (element.ValueKind != JsonValueKind.Object)
                        continue;

                    if (!element.TryGetProperty(propertyName: "RacingNumber", value: out JsonElement carNumberProp))
                        continue;

                    string carNumber = carNumberProp.GetString();
                    if (string.IsNullOrEmpty(value: carNumber))
                        continue;

                    if (!element.TryGetProperty(propertyName: "Compound", value: out JsonElement compoundProp))
                        continue;

                    string compound = compoundProp.GetString();
                    if (string.IsNullOrEmpty(value: compound) || compound.Equals(value: "UNKNOWN", comparisonType: StringComparison.OrdinalIgnoreCase))
                        continue;

                    // Store the starting tyre for this car
                    _startingTyresByCar[key: carNumber] = compound;

                    // Update driver tracking and send initial tyre message
                    FOMDriver driver = _drivers.FirstOrDefault(predicate: d => d.CarID == carNumber);
                    if (driver != null)
                    {
                        driver.CurrentCompound = compound;
                        SendTyreMessage(carNumber: carNumber, compound: compound, messages: messages);
                    }
                }   
            }

            return messages;
        }

        /// <summary>
        /// Emits one weather message for each object in a flat or nested array and skips entries
        /// whose IsValid is false; a missing IsValid counts as valid. A reading that is missing or
        /// cannot be read is passed as null.
        /// </summary>
        private List<BaseTimingMessage> HandleWeatherDataUpdate(string json, double epochTime)
        {
            List<BaseTimingMessage> messages = new List<BaseTimingMessage>();

            using JsonDocument doc = JsonDocument.Parse(json: json);
            if (doc.RootElement.ValueKind != JsonValueKind.Array)
                return messages;

            // Normalise - flatten nested arrays
            foreach (JsonElement item in doc.RootElement.EnumerateArray())
            {
                IEnumerable<JsonElement> entries = item.ValueKind == JsonValueKind.Array
                    ? item.EnumerateArray()
                    : [item];

                foreach (JsonElement element in entries)
                {
                    if (element.ValueKind != JsonValueKind.Object)
                        continue;

                    // Skip invalid weather data
                    if (element.TryGetProperty(propertyName: "IsValid", value: out JsonElement isValidProp) && !isValidProp.GetBoolean())
                        continue;

                    // Pressure is divided by 10, so 10132 becomes 1013.2; a null reading stays
                    // null, because division of a nullable double is lifted.
                    messages.Add(item: new WeatherTSMessage(
                        _sessionTime,
                        epochTime,
                        TryParseDoubleProperty(element: element, propertyName: "WindSpeed"),
                        TryParseDoubleProperty(element: element, propertyName: "WindDirection"),
                        TryParseDoubleProperty(element: element, propertyName: "AirTemp"),
                        TryParseDoubleProperty(element: element, propertyName: "Pressure") / 10,
                        TryParseDoubleProperty(element: element, propertyName: "Humidity"),
                        TryParseDoubleProperty(element: element, propertyName: "TrackTemp"),
                        null
                    ));
                }
            }

            return messages;
        }

        /// <summary>
        /// Accepts a number or numeric text: 23.4 and "23.4" both give 23.4, while "n/a", a missing
        /// property or any other JSON kind give null. Text is parsed with the invariant culture and
        /// NumberStyles.Any.
        /// </summary>
        private static double? TryParseDoubleProperty(JsonElement element, string propertyName)
        {
            if (!element.TryGetProperty(propertyName: propertyName, value: out JsonElement prop))
                return null;

            switch (prop.ValueKind)
            {
                case JsonValueKind.String:
                    return double.TryParse(s: prop.GetString(), style: NumberStyles.Any, provider: CultureInfo.InvariantCulture, result: out double str) ? str : null;
                case JsonValueKind.Number:
                    return prop.GetDouble();
                default:
                    return null;
            }
        }
        
        /// <summary>
        /// Only the first element of a non-empty array is read; any other shape is ignored.
        /// </summary>
        private void HandleMeetingDetailsUpdate(string json, double epochTime)
        {
            JsonDocument doc = JsonDocument.Parse(json: json);
            if (doc.RootElement.ValueKind != JsonValueKind.Array || doc.RootElement.GetArrayLength() == 0)
                return;

            JsonElement meetingDetails = doc.RootElement[index: 0];

            HandleEventMessageFromMeetingDetails(meetingDetails: meetingDetails, messageTime: epochTime);
        }

        /// <summary>
        /// Each array entry is one series/session pair, named for example Alpha Race from Series
        /// Alpha and Session Race. A name different from the current one first resets all session
        /// state, then emits event, session and track messages ahead of any car data. _sessionName
        /// and _serie are assigned after the reset because the reset blanks them.
        /// </summary>
        private BaseTimingMessage[] HandleTimingDataPageUpdate(string message, double epochTime)
        {
            TimingDataPageUpdateRoot[] sessions = JsonSerializer.Deserialize<TimingDataPageUpdateRoot[]>(json: message);
            List<BaseTimingMessage> messages = new List<BaseTimingMessage>();
            
            foreach (var session in sessions)
            {
                string curSessionName = $"{session.Series} {session.Session}";
                if (curSessionName != _sessionName && !string.IsNullOrEmpty(value: curSessionName))
                {
                    ResetAllVariables();
                    _sessionName = curSessionName;
                    _serie = session.Series;
                    // Only the session type Race is announced as a race; all others, qualifying
                    // included, are announced as practice.
                    messages.AddRange(collection: ProcessSessionInfoObject(sessionName: curSessionName, messageTime: epochTime, isRace: session.Session == "Race"));
                }
                
                // The payload carries a separate object for each session type. An unrecognised
                // type selects none and adds no timing messages.
                Session curSession = session.Session switch
                {
                    "Race" => session.RaceSession,
                    "Practice" => session.PracticeSession,
                    "Qualifying" => session.QualifyingSession,
                    _ => null
                };

                if (curSession != null)
                {
                    messages.AddRange(collection: ProcessSessionObject(session: curSession, epochTime: epochTime));
                }
            }

            return messages.ToArray();
        }

        /// <summary>
        /// Handles each timing line in a fixed order. The driver is found or created first, so its
        /// class, competitor, driver and tyre messages come before its timing. Pit status is
        /// updated before sectors, because sector handling reads the updated pit flag. The lap
        /// crossing comes last.
        /// </summary>
        private List<BaseTimingMessage> ProcessSessionObject(Session session, double epochTime)
        {
            List<BaseTimingMessage> messages = new List<BaseTimingMessage>();
            
            // Convert epoch time to UTC DateTime for timestamp
            _ = DateTimeOffset.FromUnixTimeMilliseconds(milliseconds: (long)(epochTime * 1000)).UtcDateTime;

            foreach (Line line in session.Lines)
            {
                // Lines without a driver number all share the empty car number.
                string carNumber = line.Driver?.RacingNumber ?? "";
                
                FOMDriver driver = GetOrCreateDriver(line: line, carNumber: carNumber, messages: messages);
                UpdatePitStatus(line: line, driver: driver, messages: messages);
                SendSectorMessages(line: line, driver: driver, messages: messages);
                SendLapMessageIfApplicable(line: line, carNumber: carNumber, messages: messages, epochTime: epochTime);
            }
            
            return messages;
        }

        /// <summary>
        /// Returns the known driver for this car or creates one, emitting class, competitor and
        /// driver announcements only when it creates one; the series string fills the class
        /// arguments. A starting compound known from configuration or tyre records is applied and
        /// sent right away.
        /// </summary>
        private FOMDriver GetOrCreateDriver(Line line, string carNumber, List<BaseTimingMessage> messages)
        {
            FOMDriver driver = _drivers.FirstOrDefault(predicate: x => x.CarID == carNumber);
            
            if (driver != null) 
                return driver;
            
            string broadcastName = line.Driver?.BroadcastName ?? "";
            string surname = line.Driver?.Surname ?? "";
            string tla = line.Driver?.TLA ?? "";

            driver = new FOMDriver(
                carNumber,
                _serie,
                broadcastName,
                surname,
                tla
            );

            messages.Add(item: new ClassInformationMessage(_serie, _serie));
            messages.Add(item: new CompetitorMessage(
                carNumber,
                carNumber,
                1,
                10,
                _serie,
                "Unknown",
                _serie));
            messages.Add(item: new DriverMessage(
                "",
                driver.DriverBroadcastName,
                carNumber,
                true));

            // Send the starting tyre if it is known for this car
            if (_startingTyresByCar.TryGetValue(key: carNumber, value: out string startingCompound))
            {
                driver.CurrentCompound = startingCompound;
                SendTyreMessage(carNumber: carNumber, compound: startingCompound, messages: messages);
            }

            // Added after the announcements, so lookups by car number find this driver from the
            // next line on.
            _drivers.Add(item: driver);
            return driver;
        }

        /// <summary>
        /// Announces a single compound as a full set, with the same tyre object in all four
        /// positions.
        /// </summary>
        private void SendTyreMessage(string carNumber, string compound, List<BaseTimingMessage> messages)
        {
            StintTyre tyre = new StintTyre(compound, compound, true);
            StintTyreSet curTyreSet = new StintTyreSet(tyre, tyre, tyre, tyre);
            StintTyresMessage stintTyresMessage = new StintTyresMessage(carNumber, curTyreSet);
            messages.Add(item: stintTyresMessage);
        }

        /// <summary>
        /// Detects pit transitions by comparing the stored flag with this line's flags, and only
        /// after the session clock has started. The stored flag is still refreshed before the
        /// start, so a car already in the pits at that point produces no later pit-in.
        /// </summary>
        private void UpdatePitStatus(Line line, FOMDriver driver, List<BaseTimingMessage> messages)
        {
            bool newInPit = line.DriverStatus?.InPit ?? false;
            bool newPitOut = line.DriverStatus?.PitOut ?? false;

            if (!driver.InPit && newInPit && _sessionStarted)
            {
                messages.Add(item: new PitInMessage(
                    driver.CarID,
                    _sessionTime,
                    -1));

                // Send a crossing for the SF line if configured
                if (_sFAtPitIn)
                {
                    // A lap time of double.MaxValue with IsCrossingInPits marks a line crossing in
                    // the pit lane that carries no real lap time.
                    messages.Add(item: new BasicTimeCrossingMessage
                    {
                        CarID = driver.CarID,
                        LapTime = double.MaxValue,
                        SessionTime = _sessionTime,
                        LapNumber = -1,
                        IsCrossingInPits = true,
                        TimeOfDay = _timeOfDay,
                    });

                    // Send lap info
                    int numberOfLaps = int.TryParse(s: line.NumberOfLaps, out int n) ? n : 0;
                    // The pit-lane crossing completes a lap, so the result reports one more than
                    // the line's count: 14 laps gives 15. A count that is zero or cannot be parsed
                    // sends nothing.
                    if (numberOfLaps > 0)
                    {
                        messages.Add(item: new LaptimeResultsUpdateMessage(
                            driver.CarID,
                            numberOfLaps + 1,
                            -1,
                            -1,
                            -1,
                            _sessionTime));
                    }
                }
            }
            else if (driver.InPit && newPitOut && _sessionStarted)
            {
                // Pit exit needs both the stored in-pit flag and PitOut on this line.
                messages.Add(item: new PitOutMessage(
                    driver.CarID,
                    _sessionTime,
                    -1,
                    -1));

                // With exactly two configured compounds, a stop switches the car to the other one:
                // current Soft with the list Soft;Hard gives Hard. A current compound not in the
                // list switches to the first one listed.
                if (_availableTyreCompounds.Count == 2 && !string.IsNullOrEmpty(value: driver.CurrentCompound))
                {
                    string oppositeCompound = _availableTyreCompounds.FirstOrDefault(predicate: c => c != driver.CurrentCompound);
                    if (!string.IsNullOrEmpty(value: oppositeCompound))
                    {
                        driver.CurrentCompound = oppositeCompound;
                        SendTyreMessage(carNumber: driver.CarID, compound: oppositeCompound, messages: messages);
                    }
                }
            }

            driver.InPit = newInPit;
        }

        /// <summary>
        /// Converts session seconds to record time using the detected start, so start 4999 plus
        /// 95.5 gives 5094.5. Before the start is known, it returns the current record time.
        /// </summary>
        private double GetTimeOfDay(double sessionTime)
        {
            if (_sessionStartedEpochTime.HasValue)
                return _sessionStartedEpochTime.Value + sessionTime;
            
            return _timeOfDay;
        }
        
        /// <summary>
        /// Sends at most one lap crossing per car per lap count, and only when the last sector has
        /// a positive time. Lap and race times arrive in milliseconds, so 92456 becomes 92.456
        /// seconds. A missing race time falls back to the clock-derived session time, and when both
        /// times are missing the clock value also stands in as the lap time.
        /// </summary>
        private void SendLapMessageIfApplicable(Line line, string carNumber, List<BaseTimingMessage> messages, double epochTime)
        {
            double lapTime = (line.LastLapTime?.ValueAsTime ?? 0) / 1000.0;
            double sessionTime = line.RaceTimeAsMilliseconds / 1000.0;
            int numberOfLaps = int.TryParse(s: line.NumberOfLaps, out int n) ? n : 0;

            // Check lap completion info
            double secondsTime;
            if (!double.TryParse(s: line.Sectors?.LastOrDefault()?.Value, style: NumberStyles.Float, provider: CultureInfo.InvariantCulture, result: out secondsTime) || secondsTime <= 0)
                return; // This is false for sectors that have either just been marked (new sector from lap+1) or that don't have a time recorded

            // For lap messages, we require both lapTime AND sessionTime
            if (lapTime <= 0 && sessionTime <= 0)
            {
                // But we don't know the session time if this is the first lap
                // if lapTime isn't 0, we've already processed a lap
                // but if secondsTime > 0, we've got sectors in this lap, so we can use the sessionTime as the lapTime
                if (secondsTime > 0)
                {
                    lapTime = _sessionTime;
                    sessionTime = _sessionTime;
                }
                else
                {
                    return;
                }
            }

            // The race time can be 0 even when we have a valid session time
            if (sessionTime == 0)
                sessionTime = _sessionTime;

            // If we have no reference time, use lap time as session time (first lap scenario)
            if (lapTime == 0 && sessionTime != 0 && numberOfLaps == 1)
            {
                lapTime = sessionTime;
            }

            // We still need at least one valid time to process
            if (sessionTime <= 0)
                return;

            // Send lap data if the lap has changed
            if (!_lastLapSent.TryGetValue(key: carNumber, out int lastLap) || numberOfLaps > lastLap)
            {
                messages.Add(item: new BasicTimeCrossingMessage
                {
                    CarID = carNumber,
                    LapTime = lapTime,
                    SessionTime = sessionTime,
                    LapNumber = -1,
                    AllowFirstLapAsBest = false,
                    IsCrossingInPits = line.DriverStatus?.InPit ?? false,
                    TimeOfDay = GetTimeOfDay(sessionTime: sessionTime),
                });
                
                // The heartbeat keeps status Unknown and moves the reported session time to this
                // crossing.
                var heartbeat = new HeartbeatMessage(
                        eTrackStatus.Unknown,
                        -1,
                        _previousTimeRemaining,
                        sessionTime,
                        GetTimeOfDay(sessionTime: sessionTime)
                    );
                    messages.Add(item: heartbeat);

                messages.Add(item: new LaptimeResultsUpdateMessage(
                    carNumber,
                    numberOfLaps,
                    -1,
                    -1,
                    -1,
                    sessionTime));

                // Recorded after sending, so later snapshots of the same lap are ignored.
                _lastLapSent[key: carNumber] = numberOfLaps;
            }
        }
        
        /// <summary>
        /// Emits each positive sector time at most once per car and lap key. The key is the line's
        /// lap count, plus one when the last sector is blank, except under the SF-at-pit option
        /// while the car is in the pits. With a blank last sector, crossing times accumulate from
        /// the race time: race time 1000 with sectors 30.1 and 31.2 gives 1030.1 and 1061.3.
        /// Otherwise each sector is stamped with the race time itself.
        /// </summary>
        private void SendSectorMessages(Line line, FOMDriver driver, List<BaseTimingMessage> messages)
        {
            if (line.Sectors == null)
                return;

            // Find which sector is marked to determine what we should send
            bool markerFound = String.IsNullOrEmpty(value: line.Sectors.LastOrDefault()?.Value);
            
            // What is the current session time?
            double sessionTime = line.RaceTimeAsMilliseconds / 1000.0;
            int numberOfLaps = int.TryParse(s: line.NumberOfLaps, out int n) ? n : 0;
            int newLap = numberOfLaps;
            
            // When the marker is found it means we just crossed the sector 3 but the lap hasn't incremented - so we should send sector time for lap+1
            // If we're in SF At Pit In, we increment only when we're not crossing the pitlane
            if (markerFound)
            {
                // Equivalent to not (SF option and in pits): only a car in the pits under the
                // option keeps its unbumped count.
                if (_sFAtPitIn && !driver.InPit || !_sFAtPitIn)
                    numberOfLaps += 1;
            }

            // A lap key different from the stored one starts a fresh set, so sector ids already
            // sent for the previous lap can be sent again for the new one.
            if (!_lastSectorsSent.TryGetValue(key: driver.CarID, out var lastSectorState) || lastSectorState.LapNumber != numberOfLaps)
            {
                lastSectorState = (numberOfLaps, new HashSet<int>());
                _lastSectorsSent[key: driver.CarID] = lastSectorState;
            }

            HashSet<int> sectorsSent = lastSectorState.SectorsSent;
            double accumulatedTimeOfDay = sessionTime;
            
            foreach (Sector sector in line.Sectors)
            {
                if (!double.TryParse(s: sector.Value, style: NumberStyles.Float, provider: CultureInfo.InvariantCulture, result: out double secondsTime) || secondsTime <= 0)
                    continue; // This is false for sectors that have either just been marked (new sector from numberOfLaps+1) or that don't have a time recorded

                // Times are added before the duplicate check, so later sectors still include
                // earlier ones that were already sent.
                if (markerFound)
                    accumulatedTimeOfDay += secondsTime;

                // Only emit a sector time once per lap+sector
                if (sectorsSent.Contains(item: sector.Id))
                    continue;

                // With no race time, the crossing is stamped with the clock-derived session time,
                // and any later sectors in this line add onto that value.
                if (sessionTime == 0)
                    accumulatedTimeOfDay = _sessionTime;

                // When we're in SF At Pit, we send the lap result before the SF line sector (id == 1)
                if (_sFAtPitIn && sector.Id == 1 && newLap > 0)
                {
                    // The lap result uses the line's unadjusted count, not the bumped lap key.
                    messages.Add(item: new LaptimeResultsUpdateMessage(
                        driver.CarID,
                        newLap,
                        -1,
                        -1,
                        -1,
                        sessionTime));
                }
                
                // TimelineNumber carries the sector id as text, the same strings 1, 2 and 3 the
                // default track uses. Sector 3 is flagged as start/finish, and the time of day
                // comes from GetTimeOfDay.
                messages.Add(item: new AdvSectorTimeLineCrossing
                {
                    CompetitorNumber = driver.CarID,
                    TimelineNumber = sector.Id.ToString(),
                    TimelineCrossingTimeOfDay = GetTimeOfDay(sessionTime: accumulatedTimeOfDay),
                    SectorTime = secondsTime,
                    SessionTime = accumulatedTimeOfDay,
                    LapNumber = -1,
                    AllowFirstLapAsBest = false,
                    IsStartFinish = sector.Id == 3,
                    TrackStatus = eTrackStatus.Unknown,
                });
                
                sectorsSent.Add(item: sector.Id);
                lastSectorState = (numberOfLaps, sectorsSent);
            }

            // Writes the entry back. The set is shared by reference, so the ids added above are
            // already held in the dictionary.
            _lastSectorsSent[key: driver.CarID] = lastSectorState;
        }

        /// <summary>
        /// Announces a new session in a fixed order: event, session info, then the default track.
        /// The record time is read as Unix seconds, scaled to milliseconds, truncated to whole
        /// milliseconds and given as UTC. The event name is still empty if no meeting details
        /// arrived before.
        /// </summary>
        private List<BaseTimingMessage> ProcessSessionInfoObject(string sessionName, double messageTime, bool isRace)
        {
            List<BaseTimingMessage> messages = new List<BaseTimingMessage>();
            
            // Use message timestamp for event session time
            DateTime seenTime = DateTimeOffset.FromUnixTimeMilliseconds(milliseconds: (long)(messageTime * 1000)).UtcDateTime;

            messages.Add(item: new EventMessage(_eventName, seenTime));
            messages.Add(item: new SessionInfoMessage(
                sessionName,
                sessionName,
                isRace ? eSessionType.Race : eSessionType.Practice,
                this,
                seenTime
            ));
            messages.Add(item: CreateDefault3SectorTrack());
            
            return messages;
        }
        
        /// <summary>
        /// Builds the layout assumed for every session: three sectors using timeline strings 1, 2
        /// and 3, no speed sectors or extra timelines, and one speed trap. Subclasses may override
        /// it. The track name includes a new Guid on each call, so each session announces a
        /// distinct track.
        /// </summary>
        protected virtual AdvTrackInformationMessage CreateDefault3SectorTrack()
        {
            // Create a standard 3-sector track configuration for FOM-based series
            
            // Define the 3 sectors
            SectorInfo sector1 = new SectorInfo(
                "S1",
                "3",
                "1",
                1000.0,
                false,
                true);
            
            SectorInfo sector2 = new SectorInfo(
                "S2",
                "1",
                "2",
                1000.0,
                false,
                false);
            
            SectorInfo sector3 = new SectorInfo(
                "S3",
                "2",
                "3",
                1000.0,
                true,
                false);
            
            List<SectorInfo> curSectors = new List<SectorInfo> { sector1, sector2, sector3 };
            List<SectorInfo> speedSectors = new List<SectorInfo>();
            List<SectorInfo> timeLines = new List<SectorInfo>();

            SpeedTrapInfo speed1 = new SpeedTrapInfo("Speed1", 0);
            List<SpeedTrapInfo> speedTraps = new List<SpeedTrapInfo>();
            speedTraps.Add(item: speed1); 
            
            // Create the AdvInfo message
            return new AdvTrackInformationMessage(
                curSectors,
                speedSectors,
                timeLines,
                speedTraps,
                new List<SectorInfo>(),
                $"Default FOM Track {Guid.NewGuid()}",
                3000,
                3,
                "3",
                false
            );
        }

        /// <summary>
        /// Lists the methods to subscribe to on each hub. The hub names differ in letter case from
        /// the ones ProcessWebSocketData tests, which compares ignoring case. Several listed
        /// methods have no handler and yield only raw messages.
        /// </summary>
        public Dictionary<string, string[]> GetExpectedMethodsPerHub()
        {
            return new Dictionary<string, string[]>
            {
                { "ClocksHub", new[] { "sessionTimeUpdate", "clocksUpdate" } },
                { "FlagsHub", new[] { "flagsUpdate" } },
                { "MeetingDetailsHub", new [] { "meetingDetailsUpdate" } },
                { "Page1Hub", new[] { "timingDataPageUpdate", "bestSectorsUpdate" } },
                { "Page3Hub", new[] { "weatherDataUpdate", "weatherGraphConfigUpdate", "circuitMapLocationUpdate" } },
                { "Page5Hub", new[] { "timingDataPageUpdate", "bestSectorsUpdate", "tyreTypesUpdate", "page5RaceControlMessagesUpdate" } },
                { "TrackStatusHub", new[] { "trackStatusUpdate" } },
                { "SafetyPageHub", new[] { "safetyPageUpdate" } },
            };
        }

        /// <summary>
        /// Chrome CDP input uses the same record format and the same path as socket data.
        /// </summary>
        public BaseTimingMessage[] ProcessChromeCDPData(string topic, object data)
        {
            return ProcessWebSocketData(topic: topic, data: data);
        }
    }
}
