/*
 * Carries one car's lap crossing under code "SF": lap time, session time, whether the crossing was
 * in the pits, and an optional lap number, time of day and track status. It also carries flags
 * about best-lap handling and track limits. Values are set through one of four constructors, or by
 * System.Text.Json through the parameterless one. Whatever a constructor does not take keeps its
 * default: -1 for LapNumber and TimeOfDay, IgnoreUpdate for TrackStatus and false for the
 * booleans.
 */
using System;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.Communication;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("SF")]
	public class BasicTimeCrossingMessage : BaseTimingMessage, ISessionTimeMessage
	{
		#region Variables
		protected string myCarID;
		protected double myLapTime;
		/// <summary>
		/// Backs SessionTime, which is written as "st"; the constructors take it as aTotalTime.
		/// </summary>
		protected double myTotalTime;
		protected bool myIsCrossingInPits;
        protected int myLapNumber = -1;
        protected eTrackStatus myTrackStatus = eTrackStatus.IgnoreUpdate;
        #endregion

        #region Properties

        [JsonPropertyName("cid")]
		public string CarID
		{
			get { return myCarID; }
			set { myCarID = value; }
		}

		[JsonPropertyName("lt")]
		public double LapTime
		{
			get { return myLapTime; }
			set { myLapTime = value; }
		}

		[JsonPropertyName("st")]
		public double SessionTime
		{
			get { return myTotalTime; }
			set { myTotalTime = value; }
		}

		[JsonPropertyName("ip")]
		public bool IsCrossingInPits
		{
			get { return myIsCrossingInPits; }
			set { myIsCrossingInPits = value; }
		}

        [JsonPropertyName("aflb")]
        public bool AllowFirstLapAsBest { get; set; }

        /// <summary>
        /// Stays -1 until set; only the constructors taking timeOfDay change it.
        /// </summary>
        [JsonPropertyName("tod")]
        public double TimeOfDay { get; set; } = -1;

        [JsonPropertyName("ln")]
        public int LapNumber
        {
            get { return myLapNumber; }
            set { myLapNumber = value; }
        }

        [JsonPropertyName("ts")]
        public eTrackStatus TrackStatus
        {
            get { return myTrackStatus; }
            set { myTrackStatus = value; }
        }

        /// <summary>
        /// Not serialized and true for every instance of this message type.
        /// </summary>
        [JsonIgnore]
        public bool ValidForReplayTimeCalculation
        {
            get { return true; }
        }

        /// <summary>
        /// No constructor sets this; it changes only through the setter or an "ifb" JSON value.
        /// </summary>
        [JsonPropertyName("ifb")]
        public bool IgnoreForBest { get; set; }

        /// <summary>
        /// Has no JsonPropertyName, so unlike the other properties it is written under a name
        /// chosen by the serializer's naming settings instead of a short key; no constructor sets
        /// it.
        /// </summary>
        public bool TrackLimits { get; set; }

        #endregion

        #region Constructors

        public BasicTimeCrossingMessage()
		{
		}

		public BasicTimeCrossingMessage(string aCarID, double aLapTime, double aTotalTime, bool anIsCrossingInPits, bool anAllowFirstLapAsBest)
		{
			myCarID = aCarID;
			myLapTime = aLapTime;
			myTotalTime = aTotalTime;
			myIsCrossingInPits = anIsCrossingInPits;
            AllowFirstLapAsBest = anAllowFirstLapAsBest;
		}

        /// <summary>
        /// The lap number comes third here, between aLapTime and aTotalTime.
        /// </summary>
        public BasicTimeCrossingMessage(string aCarID, double aLapTime, int aLapNumber, double aTotalTime, bool anIsCrossingInPits, bool anAllowFirstLapAsBest)
        {
            myCarID = aCarID;
            myLapTime = aLapTime;
            myTotalTime = aTotalTime;
            myIsCrossingInPits = anIsCrossingInPits;
            myLapNumber = aLapNumber;
            AllowFirstLapAsBest = anAllowFirstLapAsBest;
        }

        public BasicTimeCrossingMessage(string aCarID, double aLapTime, double aTotalTime, bool anIsCrossingInPits, bool anAllowFirstLapAsBest, double timeOfDay)
        {
            myCarID = aCarID;
            myLapTime = aLapTime;
            myTotalTime = aTotalTime;
            myIsCrossingInPits = anIsCrossingInPits;
            TimeOfDay = timeOfDay;
            AllowFirstLapAsBest = anAllowFirstLapAsBest;
        }

        /// <summary>
        /// The only constructor that sets lap number, time of day and track status together.
        /// </summary>
        public BasicTimeCrossingMessage(string aCarID, double aLapTime, int aLapNumber, double aTotalTime, bool anIsCrossingInPits, bool anAllowFirstLapAsBest, double timeOfDay, eTrackStatus trackStatus)
        {
            myCarID = aCarID;
            myLapTime = aLapTime;
            myLapNumber = aLapNumber;
            myTotalTime = aTotalTime;
            myIsCrossingInPits = anIsCrossingInPits;
            TimeOfDay = timeOfDay;
            AllowFirstLapAsBest = anAllowFirstLapAsBest;
            TrackStatus = trackStatus;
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
