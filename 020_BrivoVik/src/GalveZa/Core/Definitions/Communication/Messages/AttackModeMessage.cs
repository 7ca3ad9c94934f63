/*
 * Reports under code "AM" whether attack mode is active for one car, identified by CarID; the
 * values come either from the two-argument constructor or from the deserialized "cid" and "ia"
 * properties.
 */
using System;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("AM")]
    public class AttackModeMessage : BaseTimingMessage
    {
        #region Variables
        protected string myCarID;
        #endregion

        #region Properties
        [JsonPropertyName("cid")]
        public string CarID
        {
            get { return myCarID; }
            set { myCarID = value; }
        }

        /// <summary>
        /// False unless set, so a message built by the parameterless constructor with no "ia" value
        /// reads as inactive.
        /// </summary>
        [JsonPropertyName("ia")]
        public bool IsActive { get; set; }
        #endregion

        #region Constructors
        public AttackModeMessage()
        {
        }

        public AttackModeMessage(string aCarID, bool isActive)
        {
            myCarID = aCarID;
            IsActive = isActive;
        }
        #endregion

        #region BaseItemImplementation
        public override string SerializeMessage()
        {
            throw new NotImplementedException();
        }

        public override bool DeserializeMessage(string[] messageParams)
        {
            throw new NotImplementedException();
        }
        #endregion
    }
}
