/*
 * Keeps a websocket subscription to a telemetry channel and turns each received frame into timing
 * messages for the callback given to the constructor. Start builds the client once and sends the
 * init and subscribe frames after every connection. Stop disposes the client and clears it, so a
 * later Start builds a new one. ProcessRawTelemetryMessage serves both the live socket and
 * ProcessDbStream, which replays stored text. It can keep a gzipped raw copy, then decodes base64
 * JSON car samples and emits one bulk GPS message for each distinct sample time.
 */
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Logging;
using BrivoVik.Core.CS.Utilities;
using GalveZa.Core.Definitions.Communication.Messages;
using NLog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.WebSockets;
using System.Reactive.Linq;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using Websocket.Client;
using CarGpsPoint = BrivoVik.Core.Definitions.Communication.Implementation.Messages.CarGpsPoint;
using BulkCarGpsPointMessage = BrivoVik.Core.Definitions.Communication.Implementation.Messages.BulkCarGpsPointMessage;

namespace BrivoVik.Core.CS.CommunicationInterfaces
{
    public class ImsaTelemetryReader
    {
        private static readonly ExtendedLogger _logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();
        /// <summary>
        /// Called once per received frame, even when processing produced an empty list.
        /// </summary>
        private readonly Action<List<BaseTimingMessage>> _submitMessages;
        private const string WebsocketUrl = "wss://YOUR_APPSYNC_API_ID.appsync-realtime-api.us-east-1.amazonaws.com/event/realtime";

        /// <summary>
        /// Read while each message is processed and copied into every point's data, so a change
        /// applies only to later messages.
        /// </summary>
        public double EnergyRefillRate { get; set; } = 2.5;
        public bool RecordTelemetryInDatabase { get; set; } = true;

        public ImsaTelemetryReader(Action<List<BaseTimingMessage>> submitMessages)
        {
            _submitMessages = submitMessages;
        }

        /// <summary>
        /// WebsocketClient calls this factory to build the underlying socket on each connection
        /// attempt, so the subprotocols are set every time.
        /// </summary>
        private ClientWebSocket ClientFactory()
        {
            ClientWebSocket ws = new()
            {
                Options =
                {
                    UseDefaultCredentials = false
                }
            };
            ws.Options.AddSubProtocol("aws-appsync-event-ws");
            ws.Options.AddSubProtocol("header-YOUR_BASE64_ENCODED_AUTH_HEADER");

            return ws;
        }

        /// <summary>
        /// Null means not started; InitializeWebsocket and Stop use it as the running flag.
        /// </summary>
        private WebsocketClient? _client;
        private void InitializeWebsocket()
        {
            // Repeated Start calls leave an existing client untouched.
            if (_client != null)
            {
                return;
            }

            _client = new WebsocketClient(new Uri(WebsocketUrl), ClientFactory);
            // Websocket.Client reconnects when no message has arrived for 30 seconds.
            _client.ReconnectTimeout = TimeSpan.FromSeconds(30);

            // This event also fires on the first connection, so connection_init and then subscribe
            // are sent again after every reconnect, in that order.
            _client.ReconnectionHappened.Subscribe(info =>
            {
                _client.Send("{\"type\":\"connection_init\"}");
                _client.Send("{\"id\":\"5697a991-3458-44f7-bd82-38807f982648\",\"channel\":\"telemetry/message\",\"authorization\":{\"host\":\"YOUR_APPSYNC_API_ID.appsync-api.us-east-1.amazonaws.com\",\"x-amz-date\":\"20250509T212246Z\",\"x-api-key\":\"YOUR_APPSYNC_API_KEY\",\"x-amz-user-agent\":\"aws-amplify/6.14.3 framework/0\"},\"payload\":{\"channel\":\"telemetry/message\",\"extensions\":{\"authorization\":{\"host\":\"YOUR_APPSYNC_API_ID.appsync-api.us-east-1.amazonaws.com\",\"x-amz-date\":\"20250509T212246Z\",\"x-api-key\":\"YOUR_APPSYNC_API_KEY\",\"x-amz-user-agent\":\"aws-amplify/6.14.3 framework/0\"}}},\"type\":\"subscribe\"}");
            });

            _client.MessageReceived.Subscribe(msg =>
            {
                // Passing the frame type means binary frames yield only the raw copy; live frames
                // always request that copy.
                _submitMessages(ProcessRawTelemetryMessage(msg.ToString(), msg.MessageType, true));
            });

            // Started only after both subscriptions exist, so the first connection event is not
            // missed.
            _client.Start();
        }

        public void Start()
        {
            InitializeWebsocket();
        }

        public void Stop()
        {
            if (_client == null)
            {
                return;
            }

            // Errors from Dispose are ignored so the field is always cleared afterwards.
            try
            {
                _client.Dispose();
            }
            catch (Exception)
            {
            }

            _client = null;
        }

        public List<BaseTimingMessage> ProcessDbStream(string message, bool createRawTextMessage)
        {
            // A null message type skips the text-frame check, so stored strings are always
            // decoded.
            return ProcessRawTelemetryMessage(message, null, createRawTextMessage);
        }

        public List<BaseTimingMessage> ProcessRawTelemetryMessage(string message, WebSocketMessageType? messageType, bool createRawTextMessage)
        {
            List<BaseTimingMessage> ret = [];

            // Null or empty input returns an empty list, and no raw copy is made.
            if (string.IsNullOrEmpty(message))
            {
                return ret;
            }

            if (createRawTextMessage)
            {
                // The raw copy is added before any decoding, so it survives binary frames and
                // parse failures; it is stamped with local time.
                ret.Add(new RawTextMessage(DateTime.Now, (Compression.GetGzippedString(message)), "IMSATelemGzipped"));
            }

            if (messageType != null && messageType != WebSocketMessageType.Text)
            {
                return ret;
            }

            try
            {
                // Two layouts are accepted: a top-level "event" JSON string whose data is base64,
                // or payload.data.subscribe.data holding base64 directly. "event" is checked
                // first.
                RawImsaWebsocketMessage? rawMessage = message.Deserialize<RawImsaWebsocketMessage>();
                ImsaSubscriptionPayload? sub = rawMessage?.Payload?.Data?.Subscribe;
                List<GtpTelemetryMessage>? telem = null;
                if (!string.IsNullOrEmpty(rawMessage.Event))
                {
                    var evt = rawMessage.Event.Deserialize<ImsaSubscriptionPayload>();
                    telem = Encoding.UTF8.GetString(Convert.FromBase64String(evt.Data)).Deserialize<List<GtpTelemetryMessage>>();
                }
                else if (sub != null && !string.IsNullOrEmpty(sub.Data))
                {
                    telem = Encoding.UTF8.GetString(Convert.FromBase64String(sub.Data)).Deserialize<List<GtpTelemetryMessage>>();
                }
                else
                {
                    // A message with neither layout, such as an acknowledgement, yields only the
                    // raw copy if one was requested.
                    return ret;
                }

                if (telem == null)
                {
                    return ret;
                }

                // Samples sharing a Time become one bulk message: times 100, 100 and 101 give two
                // messages, holding 2 and 1 points.
                IEnumerable<IGrouping<int, GtpTelemetryMessage>> grouped = telem.GroupBy(x => x.Time);
                foreach (IGrouping<int, GtpTelemetryMessage> group in grouped)
                {
                    var ts = group.Key.GetDateTimeFromUnixTimestamp();
                    List<CarGpsPoint> points = group.Select(x =>
                    {
                        // A gear that is not a number, or is null, is stored as 0 because TryParse
                        // sets the out value to 0 when it fails.
                        int.TryParse(x.Gear, out int gear);
                        // Position is given as 0,0 and speed is divided by 3.6 (km/h to m/s), so
                        // 180 becomes 50.
                        return new CarGpsPoint(x.CarNumber, 0, 0, x.Speed / 3.6, RecordTelemetryInDatabase, true,
                            false, "rgps", new()
                            {
                                { "EnergyRemaining", x.EnergyRemaining },
                                { "EnergyRefillRate", EnergyRefillRate },
                                { "Throttle", x.ThrottlePercentage },
                                { "Brake", x.BrakePercentageFront },
                                { "Gear", gear },
                                { "RegenActive", x.Regen },
                            });
                    }).ToList();
                    ret.Add(new BulkCarGpsPointMessage(ts, points));
                }
            }
            catch (Exception e)
            {
                // Anything already added stays in the returned list, including the raw copy and
                // any bulk messages built before the failure.
                _logger.Debug(e, "{A4E6F163-493D-4322-A656-F11FE975153E}", $"Failed to decode message: {message}");
            }

            return ret;
        }
    }
}
