/*
 * Sends a power mode value with the session time it belongs to, for one item and target control.
 * Clone copies both values through the four-argument constructor, which again passes Guid.Empty as
 * the sender.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class KilowattUIUpdateMessage : BaseUIUpdateMessage
    {
        public double SessionTime { get; set; }
        public int PowerMode { get; set; }

        public KilowattUIUpdateMessage() : base("")
        {

        }

        public KilowattUIUpdateMessage(string anID, System.Guid aTargetControlID, double aSessionTime, int aPowerMode) : base (anID, aTargetControlID, Guid.Empty)
        {
            SessionTime = aSessionTime;
            PowerMode = aPowerMode;
        }

        public override IUIUpdateMessage Clone()
        {
            return new KilowattUIUpdateMessage(myItemID,myTargetControlID, SessionTime,PowerMode);
        }
    }
}
