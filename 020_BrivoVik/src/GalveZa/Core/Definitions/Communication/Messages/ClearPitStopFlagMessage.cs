using System;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    /// <summary>
    /// Tagged "CP".
    /// </summary>
    [TimingMessage("CP")]
    public class ClearPitStopFlagMessage : BaseTimingMessage
    {
        private string myCarID;

        /// <summary>
        /// Read-only to callers: CarID is set through the constructor taking aCarID or by deserialization;
        /// the parameterless constructor alone leaves it null.
        /// </summary>
        [JsonPropertyName("cid")]
        [JsonInclude]
        public string CarID
        {
            get { return myCarID; }
            private set { myCarID = value; }
        }

        public ClearPitStopFlagMessage()
        {
        }

        public ClearPitStopFlagMessage(string aCarID)
        {
            myCarID = aCarID;
        }

        public override string SerializeMessage()
        {
            throw new NotImplementedException();
        }

        public override bool DeserializeMessage(string[] messageParams)
        {
            throw new NotImplementedException();
        }
    }
}
