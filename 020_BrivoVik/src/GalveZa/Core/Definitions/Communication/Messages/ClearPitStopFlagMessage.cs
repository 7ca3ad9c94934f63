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
        /// Read-only: CarID is set only through the constructor taking aCarID, so the parameterless
        /// constructor leaves it null.
        /// </summary>
        [JsonPropertyName("cid")]
        public string CarID
        {
            get { return myCarID; }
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
