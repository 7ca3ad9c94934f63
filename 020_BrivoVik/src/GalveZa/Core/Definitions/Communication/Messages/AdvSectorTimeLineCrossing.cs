/*
 * Carries one competitor crossing a timeline, tagged with message code "SL". It holds the
 * competitor and timeline, the time of day and session time of the crossing, the sector time,
 * whether the line is start/finish, and an optional lap number, track status and on-track flag.
 * Every field is a plain get/set, so the object is filled either through one of the constructors
 * or by System.Text.Json through the parameterless constructor and the short property names. The
 * constructors differ only in which optional values they set. Any value a constructor does not
 * take keeps its field default: -1 laps, IgnoreUpdate status and a null IsOnTrack.
 */
using System;
using BrivoVik.Core.Definitions.Communication;
using BrivoVik.Core.Definitions.Enums;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("SL")]
    public class AdvSectorTimeLineCrossing : BaseTimingMessage, ISessionTimeMessage
    {
        #region Variables
        private string myCompetitorNumber;
        private string myTimelineNumber;
        private double myTimelineCrossingTimeOfDay;
        private double myTimeLineCrossingSessionTime;
        private double mySectorTime;
        private bool myIsStartFinish;
        /// <summary>
        /// Stays -1 unless the constructor taking aLapNumber is used or an "ln" value is
        /// deserialized; no other constructor touches it.
        /// </summary>
        private int myLapNumber = -1;
        /// <summary>
        /// Every constructor keeps this default except the one taking aTrackStatus.
        /// </summary>
        private eTrackStatus myTrackStatus = eTrackStatus.IgnoreUpdate;
        #endregion

        #region Properties
        [JsonPropertyName("cn")]
        public string CompetitorNumber
        {
            get { return myCompetitorNumber; }
            set { myCompetitorNumber = value; }
        }

        [JsonPropertyName("tn")]
        public string TimelineNumber
        {
            get { return myTimelineNumber; }
            set { myTimelineNumber = value; }
        }

        [JsonPropertyName("ctod")]
        public double TimelineCrossingTimeOfDay
        {
            get { return myTimelineCrossingTimeOfDay; }
            set { myTimelineCrossingTimeOfDay = value; }
        }

        /// <summary>
        /// In this class "st" is the sector time, while in BasicTimeCrossingMessage the same key
        /// holds the session time, so a payload's "st" can only be read correctly together with its
        /// message type.
        /// </summary>
        [JsonPropertyName("st")]
        public double SectorTime
        {
            get { return mySectorTime; }
            set { mySectorTime = value; }
        }

		/// <summary>
		/// Backed by myTimeLineCrossingSessionTime and written as "cst"; every constructor but the
		/// parameterless one sets it from aTimeLineCrossingSessionTime.
		/// </summary>
		[JsonPropertyName("cst")]
		public double SessionTime
		{
			get { return myTimeLineCrossingSessionTime; }
			set { myTimeLineCrossingSessionTime = value; }
		}

		[JsonPropertyName("isf")]
        public bool IsStartFinish
        {
            get { return myIsStartFinish; }
            set { myIsStartFinish = value; }
        }

        [JsonPropertyName("aflb")]
        public bool AllowFirstLapAsBest { get; set; }

        /// <summary>
        /// Nullable so that "not given" stays apart from false; only the constructor ending in bool
        /// isOnTrack sets it, and all others leave it null.
        /// </summary>
        [JsonPropertyName("iot")]
        public bool? IsOnTrack { get; set; }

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
        /// Not written to JSON and fixed at true, so each instance reports itself valid for replay
        /// time calculation whatever its values are.
        /// </summary>
        [JsonIgnore]
        public bool ValidForReplayTimeCalculation
        {
            get { return true; }
        }
        #endregion

        #region Constructors

        public AdvSectorTimeLineCrossing()
        {

        }

        /// <summary>
        /// Sets the six core values and AllowFirstLapAsBest; LapNumber stays -1, TrackStatus stays
        /// IgnoreUpdate and IsOnTrack stays null.
        /// </summary>
        public AdvSectorTimeLineCrossing(string aCompetitorNumber, string aTimelineNumber, double aTimelineCrossingTimeOfDay, double aSectorTime, bool aIsStartFinish, double aTimeLineCrossingSessionTime, bool anAllowFirstLapAsBest)
        {
            myCompetitorNumber = aCompetitorNumber;
            myTimelineNumber = aTimelineNumber;
            myTimelineCrossingTimeOfDay = aTimelineCrossingTimeOfDay;
            mySectorTime = aSectorTime;
            myIsStartFinish = aIsStartFinish;
            myTimeLineCrossingSessionTime = aTimeLineCrossingSessionTime;
            AllowFirstLapAsBest = anAllowFirstLapAsBest;
        }

        /// <summary>
        /// AllowFirstLapAsBest keeps its default, false.
        /// </summary>
        public AdvSectorTimeLineCrossing(string aCompetitorNumber, string aTimelineNumber, double aTimelineCrossingTimeOfDay, double aSectorTime, bool aIsStartFinish, double aTimeLineCrossingSessionTime) : this(aCompetitorNumber, aTimelineNumber, aTimelineCrossingTimeOfDay, aSectorTime, aIsStartFinish, aTimeLineCrossingSessionTime, false)
        {
        }

        /// <summary>
        /// Same as the seven-argument constructor plus an explicit track status. Its eighth
        /// parameter is an eTrackStatus, which is all that separates it from the overload whose
        /// eighth parameter is bool isOnTrack.
        /// </summary>
        public AdvSectorTimeLineCrossing(string aCompetitorNumber, string aTimelineNumber, double aTimelineCrossingTimeOfDay, double aSectorTime, bool aIsStartFinish, double aTimeLineCrossingSessionTime, bool anAllowFirstLapAsBest, eTrackStatus aTrackStatus)
        {
            myCompetitorNumber = aCompetitorNumber;
            myTimelineNumber = aTimelineNumber;
            myTimelineCrossingTimeOfDay = aTimelineCrossingTimeOfDay;
            mySectorTime = aSectorTime;
            myIsStartFinish = aIsStartFinish;
            myTimeLineCrossingSessionTime = aTimeLineCrossingSessionTime;
            AllowFirstLapAsBest = anAllowFirstLapAsBest;
            myTrackStatus = aTrackStatus;
        }

        /// <summary>
        /// The only constructor that sets LapNumber. Here aLapNumber sits fifth, before
        /// aIsStartFinish, unlike the order of the other overloads, so positional calls must follow
        /// this order.
        /// </summary>
        public AdvSectorTimeLineCrossing(string aCompetitorNumber, string aTimelineNumber, double aTimelineCrossingTimeOfDay, double aSectorTime, int aLapNumber, bool aIsStartFinish, double aTimeLineCrossingSessionTime, bool anAllowFirstLapAsBest)
        {
            myCompetitorNumber = aCompetitorNumber;
            myTimelineNumber = aTimelineNumber;
            myTimelineCrossingTimeOfDay = aTimelineCrossingTimeOfDay;
            mySectorTime = aSectorTime;
            myLapNumber = aLapNumber;
            myIsStartFinish = aIsStartFinish;
            myTimeLineCrossingSessionTime = aTimeLineCrossingSessionTime;
            AllowFirstLapAsBest = anAllowFirstLapAsBest;
        }

        /// <summary>
        /// Gives IsOnTrack a non-null value, while TrackStatus and LapNumber keep their defaults.
        /// </summary>
        public AdvSectorTimeLineCrossing(string aCompetitorNumber, string aTimelineNumber, double aTimelineCrossingTimeOfDay, double aSectorTime, bool aIsStartFinish, double aTimeLineCrossingSessionTime, bool anAllowFirstLapAsBest, bool isOnTrack)
        {
            myCompetitorNumber = aCompetitorNumber;
            myTimelineNumber = aTimelineNumber;
            myTimelineCrossingTimeOfDay = aTimelineCrossingTimeOfDay;
            mySectorTime = aSectorTime;
            myIsStartFinish = aIsStartFinish;
            myTimeLineCrossingSessionTime = aTimeLineCrossingSessionTime;
            AllowFirstLapAsBest = anAllowFirstLapAsBest;
            this.IsOnTrack = isOnTrack;
        }
        #endregion

        #region BaseImplementations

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
