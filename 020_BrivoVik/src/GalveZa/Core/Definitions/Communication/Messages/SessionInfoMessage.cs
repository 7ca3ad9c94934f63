/*
 * Timing message tagged "$SE" that describes a session: its ID, description and type, the protocol
 * ID of the parser that produced it, and optional race length, time-of-day and timing settings.
 * SessionID and SessionDescription are kept in fields called myRunID and myRunDescription, so both
 * names point to the same values. The constructors that take a parser pass the message time to the
 * base class. The longer constructor also fills the three race-length values. ToString prints only
 * the ID and description.
 */
using BrivoVik.Core.Definitions.Communication;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using System;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("$SE")]
    public class SessionInfoMessage : BaseTimingMessage
    {
        public override string SerializeMessage()
        {
            throw new NotImplementedException();
        }

        public override bool DeserializeMessage(string[] messageParams)
        {
            throw new NotImplementedException();
        }

        #region MEMBERS

        /// <summary>
        /// Protected, so subclasses read and write the session ID here directly.
        /// </summary>
        protected string myRunID;

        protected string myRunDescription;

        protected eSessionType mySessionType;

        #endregion MEMBERS

        #region PROPERTIES

        [System.Text.Json.Serialization.JsonPropertyName("sid")]
        public string SessionID
        {
            get { return myRunID; }
            set { myRunID = value; }
        }

        [System.Text.Json.Serialization.JsonPropertyName("sd")]
        public string SessionDescription
        {
            get { return myRunDescription; }
            set { myRunDescription = value; }
        }

        [System.Text.Json.Serialization.JsonPropertyName("st")]
        public eSessionType SessionType
        {
            get { return mySessionType; }
            set { mySessionType = value; }
        }
        
        [System.Text.Json.Serialization.JsonPropertyName("pid")]
        public Guid ProtocolID { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("nl")]
        public int? NumberOfLaps { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("sl")]
        public double? SessionLength { get; set; }

        [JsonPropertyName("rlm")]
        public eRaceLengthMode? RaceLengthMode { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("uo")]
        public double UTCOffset { get; set; }

        [JsonPropertyName("stodm")]
        public eSessionTimeOfDayMode SessionTimeOfDayMode { get; set; }

        [JsonPropertyName("sst")]
        public double? SessionStartTime { get; set; }

        [JsonPropertyName("rms")]
        public double? RedMaxSeconds { get; set; }

        [JsonPropertyName("tctod")]
        public Nullable<TimeSpan> TimeCertainTimeOfDay { get; set; }

		#endregion PROPERTIES

		#region CONSTRUCTOR

		/// <summary>
		/// Nothing is set: the ID strings are null, the Guid is empty and the nullables are null.
		/// </summary>
		public SessionInfoMessage()
			: base()
		{
		}

		public SessionInfoMessage(string aSessionID, string aSessionDescription, eSessionType aSessionType, IMessageParser parser, DateTime aMessageTime) :
			base(aMessageTime)
		{
			myRunID = aSessionID;
			myRunDescription = aSessionDescription;
			mySessionType = aSessionType;
            // The parser is dereferenced here, so passing null throws NullReferenceException.
            ProtocolID = parser.GetProtocolId();
		}

        /// <summary>
        /// Does the same as the five-argument constructor and also stores the three race-length
        /// values, any of which may be null.
        /// </summary>
        public SessionInfoMessage(string aSessionID, string aSessionDescription, eSessionType aSessionType, IMessageParser parser, DateTime aMessageTime, int? numberOfLaps, double? sessionLength, eRaceLengthMode? raceLengthMode ) :
            base(aMessageTime)
        {
            myRunID = aSessionID;
            myRunDescription = aSessionDescription;
            mySessionType = aSessionType;
            ProtocolID = parser.GetProtocolId();
            this.NumberOfLaps = numberOfLaps;
            this.SessionLength = sessionLength;
            this.RaceLengthMode = raceLengthMode;
        }
#endregion CONSTRUCTOR

        public override string ToString()
        {
            // For example, ID "R1" and description "Race" give "SESSION INFO --> ID: R1;
            // Description: Race". A null part is joined in as empty text.
            return "SESSION INFO --> ID: " + myRunID + "; Description: " + myRunDescription;
        }
    }
}
