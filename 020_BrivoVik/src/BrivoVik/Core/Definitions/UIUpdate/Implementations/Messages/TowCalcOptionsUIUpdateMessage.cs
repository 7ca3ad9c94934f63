/*
 * Broadcasts tow calculation settings to all items, with a target control and a source control as
 * sender: a slow-sector threshold, a no-tow gap and a count of additional sectors. Clone rebuilds
 * the message with the same target, sender and values.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TowCalcOptionsUIUpdateMessage : BaseUIUpdateMessage
    {
        public TowCalcOptionsUIUpdateMessage() : base("")
        {
        }

        /// <summary>
        /// The two doubles are positional: the threshold comes first, then the gap.
        /// </summary>
        public TowCalcOptionsUIUpdateMessage(Guid aTargetControlID, Guid aSourceControlID, double slowSectorThreshold, double noTowGap, int additionalSectors) : base("All", aTargetControlID, aSourceControlID)
        {
            SlowSectorThreshold = slowSectorThreshold;
            NoTowGap = noTowGap;
            AdditionalSectors = additionalSectors;
        }

        public double SlowSectorThreshold { get; set; }

        public double NoTowGap { get; set; }

        public int AdditionalSectors { get; set; }

        public override IUIUpdateMessage Clone()
        {
            return new TowCalcOptionsUIUpdateMessage(this.TargetControlID, this.SenderID, this.SlowSectorThreshold, this.NoTowGap, this.AdditionalSectors);
        }
    }
}
