/*
 * Carries one track-limits warning for a driver to a target UI control: the driver, how many
 * warnings of that type, when in the session, where, and a free-text comment. All values are
 * supplied together, and Clone copies them.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Core.Definitions.UIUpdate;
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class DriverTrackLimitsWarningUIUpdateMessage:BaseUIUpdateMessage
    {
        public string DriverID { get; set; }
        public int CountForWarningType { get; set; }
        public double? SessionTime { get; set; }
        public string Location { get; set; }

        public string WarningType { get; set; }

        public string Comment { get; set; }

        /// <summary>
        /// Item ID is empty and properties stay at their defaults, so SessionTime is null and
        /// CountForWarningType is 0 until set.
        /// </summary>
        public DriverTrackLimitsWarningUIUpdateMessage() : base("")
        { }

        /// <summary>
        /// The sender slot of the base message is filled with Guid.Empty.
        /// </summary>
        public DriverTrackLimitsWarningUIUpdateMessage(string anID, string aDriverID, Guid aTargetControlID, double? aSessionTime, int countForWarningType, string location, string warningType, string comment) :
            base(anID, aTargetControlID, Guid.Empty)
        {
            DriverID = aDriverID;
            SessionTime = aSessionTime;
            CountForWarningType = countForWarningType;
            Location = location;
            WarningType = warningType;
            Comment = comment;
        }

        public override IUIUpdateMessage Clone()
        {
            // The copy is rebuilt through the full constructor, so its sender is also Guid.Empty.
            return new DriverTrackLimitsWarningUIUpdateMessage(myItemID, DriverID, myTargetControlID, SessionTime, CountForWarningType, Location, WarningType, Comment);
        }
    }
}
