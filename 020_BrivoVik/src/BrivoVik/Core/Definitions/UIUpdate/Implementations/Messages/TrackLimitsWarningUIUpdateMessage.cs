/*
 * Reports a track limits warning for one item to a target control. It carries the lap, session and
 * day time, location, warning type, a running count for that type, a comment and a driver name,
 * plus Reset and Delete flags. One constructor sets only Reset, and another sets everything except
 * Delete.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TrackLimitsWarningUIUpdateMessage : BaseUIUpdateMessage
    {
        public int CountForWarningType { get; set; }

        public int LapNumber { get; set; }
        public double? SessionTime { get; set; }

        public double? DayTime { get; set; }
        public string Location { get; set; }

        public string WarningType { get; set; }

        public string Comment { get; set; }

        public bool Reset { get; set; }

        public bool Delete { get; set; }

        public string DriverName { get; set; }

        public TrackLimitsWarningUIUpdateMessage() : base("")
        {
        }
        
        /// <summary>
        /// Every other value stays at its default: lap 0, and the times and strings null.
        /// </summary>
        public TrackLimitsWarningUIUpdateMessage(string anID, bool isReset, Guid aTargetControlID) : base(anID, aTargetControlID, Guid.Empty)
        {
            Reset = isReset;
        }

        /// <summary>
        /// driverName defaults to an empty string, not null, when left out.
        /// </summary>
        public TrackLimitsWarningUIUpdateMessage(string anID, int aLapNumber, Guid aTargetControlID, double? aSessionTime, double? aDayTime, int countForWarningType, string location, string warningType,
            string comment, bool reset, string driverName = "") : base(anID, aTargetControlID, Guid.Empty)
        {
            this.LapNumber = aLapNumber;
            this.SessionTime = aSessionTime;
            this.DayTime = aDayTime;
            CountForWarningType = countForWarningType;
            Location = location;
            WarningType = warningType;
            Comment = comment;
            Reset = reset;
            DriverName = driverName;
        }

        /// <summary>
        /// Delete is not a constructor parameter, so the object initializer copies it; without the
        /// initializer a clone would always have Delete false. A message from the reset-only
        /// constructor is cloned through the full constructor and keeps its nulls and zeros
        /// unchanged.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new TrackLimitsWarningUIUpdateMessage(this.myItemID, this.LapNumber, this.myTargetControlID,
                this.SessionTime, this.DayTime, this.CountForWarningType, this.Location, this.WarningType,
                this.Comment, this.Reset, this.DriverName)
            {
                Delete = this.Delete
            };
        }
    }
}
