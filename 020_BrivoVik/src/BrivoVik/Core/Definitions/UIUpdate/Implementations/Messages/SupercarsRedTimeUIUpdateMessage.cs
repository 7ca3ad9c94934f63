/*
 * Sends an optional red time limit in seconds to every item ("All"), keeping both the target
 * control and the sender; Clone copies all three values, and a null limit stays null.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class SupercarsRedTimeUIUpdateMessage : BaseUIUpdateMessage
    {
        public double? RedMaxSeconds { get; set; }

        public SupercarsRedTimeUIUpdateMessage() : base("")
        {
        }
        
        public SupercarsRedTimeUIUpdateMessage(Guid aTargetControlID, Guid aSenderID, double? redMaxSeconds) : base(
            "All", aTargetControlID, aSenderID)
        {
            RedMaxSeconds = redMaxSeconds;
        }

        public override IUIUpdateMessage Clone()
        {
            return new SupercarsRedTimeUIUpdateMessage(this.TargetControlID, this.SenderID, this.RedMaxSeconds);
        }
    }
}
