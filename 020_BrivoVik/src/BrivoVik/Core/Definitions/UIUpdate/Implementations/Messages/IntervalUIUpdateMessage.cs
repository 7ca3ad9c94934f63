/*
 * Carries a time interval between one car and another for a target control. The message also says
 * which interval it is, gives a position type and the stint and lap it belongs to, and flags
 * whether it was taken at the start/finish. Json.NET writes Interval under the key "intv", GapType
 * under "gt", and the rest under their property names. Clone passes every property back through
 * the full constructor.
 */
using Newtonsoft.Json;
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class IntervalUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// The values are positional, so inserting a member before the end renumbers every member
        /// after it.
        /// </summary>
        public enum eIntervalType
        {
            ToCarAhead,
            ToCarBehind,
            GapAhead,
            GapBehind,
            behind,
            infront,
        }
        public IntervalUIUpdateMessage () : base("")
        {
        }

        public IntervalUIUpdateMessage(string aCarID,Guid aTargetControlID,double anInterval,IntervalUIUpdateMessage.eIntervalType anIntervalType, GapUIUpdateMessage.PositionType aGapType, int aStintNumber, int aLapNumber, int aStintLapNumber, bool isStartFinish) : base(aCarID,aTargetControlID,Guid.Empty)
        {
            IntervalType = anIntervalType;
            Interval = anInterval;
            GapType = aGapType;
            StintNumber = aStintNumber;
            LapNumber = aLapNumber;
            StintLapNumber = aStintLapNumber;
            IsStartFinish = isStartFinish;
        }
        public eIntervalType IntervalType { get; set; }

        [JsonProperty(PropertyName = "intv")]
        public double Interval { get; set; }

        [JsonProperty(PropertyName = "gt")]
        public GapUIUpdateMessage.PositionType GapType { get; set; }

        public int StintNumber { get; set; }
        public int LapNumber { get; set; }
        public int StintLapNumber { get; set; }
        public bool IsStartFinish { get; set; }

        public override IUIUpdateMessage Clone()
        {
            return new IntervalUIUpdateMessage(myItemID,myTargetControlID,Interval,IntervalType, GapType, StintNumber, LapNumber, StintLapNumber, IsStartFinish);
        }
    }
}
