/*
 * JSON shapes for frames from the telemetry websocket. Data can arrive either as a string in Event
 * or nested under Payload, Data and then Subscribe. ImsaSubscriptionPayload is used for both
 * paths, and its Data holds base64 text that the reader decodes.
 */
using System.Text.Json.Serialization;

namespace BrivoVik.Core.CS.CommunicationInterfaces
{
    public class RawImsaWebsocketMessage
    {
        [JsonPropertyName("id")]
        public string Id { get; set; }
        [JsonPropertyName("type")]
        public string Type { get; set; }

        [JsonPropertyName("payload")]
        public ImsaSubscriptionPayloadWrapper Payload { get; set; }

        /// <summary>
        /// Holds JSON as a string, which is parsed a second time as ImsaSubscriptionPayload.
        /// </summary>
        [JsonPropertyName("event")]
        public string Event { get; set; }
    }

    public class ImsaSubscriptionPayloadWrapper
    {
        [JsonPropertyName("data")]
        public SubscriptionData Data { get; set; }
    }

    public class SubscriptionData
    {
        [JsonPropertyName("subscribe")]
        public ImsaSubscriptionPayload Subscribe { get; set; }
    }

    public class ImsaSubscriptionPayload
    {
        [JsonPropertyName("name")]
        public string Name { get; set; }
        [JsonPropertyName("__typename")]
        public string TypeName { get; set; }
        /// <summary>
        /// Base64 of UTF-8 JSON for a list of car telemetry samples.
        /// </summary>
        [JsonPropertyName("data")]
        public string Data { get; set; }
    }
}
