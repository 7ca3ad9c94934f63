/*
 * Describes a car's gap and interval for a UI control, along with the stint and lap they were
 * measured on, their IDs and the kind of update. Three fields serialise under short names through
 * Newtonsoft.Json attributes; the rest use their property names.
 */
using BrivoVik.Core.Definitions.UIUpdate;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using System;
using System.Reflection.Emit;
using System.Text.Json.Serialization;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class GapUIUpdateMessage:BaseUIUpdateMessage
    {
        /// <summary>
        /// Serialised as "g"; any reader of the JSON must use the same short name, as with "gt" and
        /// "intv".
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "g")]
        public double Gap { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "gt")]
        public PositionType GapType { get; set; }

        public int LapsBack { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "intv")]
        public double Interval { get; set; }

        public int StintNumber { get; set; }

        public int LapNumber { get; set; }

        public int StintLapNumber { get; set; }
        public Guid LapID { get; set; }
        public Guid StintID { get; set; }

        public eGapUpdateType GapUpdateType { get; set; }
        /// <summary>
        /// Overall and Category are fixed at 0 and 1, and the later members follow on as 2 to 6.
        /// Inserting a member in the middle shifts every value after it.
        /// </summary>
        public enum PositionType
        {
            Overall = 0,
            Category = 1,
            OverallPosition,
            GapToCarInFront,
            PositionClass,
            PositionOverall,
            ClassPosition,
        }

        public GapUIUpdateMessage(): base("")
        {
            
        }

        /// <summary>
        /// Leaves LapsBack at 0; the other constructor sets it.
        /// </summary>
        public GapUIUpdateMessage(string aCarID, Guid aTargetControlID, double aGap, double anInterval, PositionType aGapType, int aStintNumber, int aLapNumber, int aStintLapNumber, Guid lapId, Guid stintId, eGapUpdateType gapUpdateType):base(aCarID, aTargetControlID, Guid.Empty)
        {
            Gap = aGap;
            GapType = aGapType;
            Interval = anInterval;
            StintNumber = aStintNumber;
            LapNumber = aLapNumber;
            StintLapNumber = aStintLapNumber;
            GapUpdateType = gapUpdateType;
            LapID = lapId;
            StintID = stintId;
        }

        public GapUIUpdateMessage(string aCarID, Guid aTargetControlID, double aGap, double anInterval, PositionType aGapType, int aLapsBack, int aStintNumber, int aLapNumber, int aStintLapNumber, Guid lapId, Guid stintId, eGapUpdateType gapUpdateType)
            : base(aCarID, aTargetControlID, Guid.Empty)
        {
            Gap = aGap;
            GapType = aGapType;
            LapsBack = aLapsBack;
            Interval = anInterval;
            StintNumber = aStintNumber;
            LapNumber = aLapNumber;
            StintLapNumber = aStintLapNumber;
            GapUpdateType = gapUpdateType;
            LapID = lapId;
            StintID = stintId;
        }

        public override IUIUpdateMessage Clone()
        {
            // Uses the constructor that takes LapsBack, so the copy keeps it.
            return new GapUIUpdateMessage(myItemID, myTargetControlID, Gap, Interval, GapType, LapsBack, StintNumber, LapNumber, StintLapNumber, LapID, StintID, GapUpdateType);
        }
    }
}
