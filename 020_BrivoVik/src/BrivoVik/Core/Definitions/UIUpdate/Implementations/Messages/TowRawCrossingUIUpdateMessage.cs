/*
 * Passes one raw section crossing for a car, as a TowSectionCrossingItem, from a source control to
 * a target control. Clone creates a new message around the same crossing object, so changes to the
 * crossing show through both messages.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TowRawCrossingUIUpdateMessage : BaseUIUpdateMessage
    {
        public TowRawCrossingUIUpdateMessage() : base("")
        {
        }

        public TowRawCrossingUIUpdateMessage(string aCarID, Guid aTargetControlID, Guid aSourceControlID, TowSectionCrossingItem crossing) : base(aCarID, aTargetControlID, aSourceControlID)
        {
            RawCrossing = crossing;
        }

        public TowSectionCrossingItem RawCrossing { get; set; }


        public override IUIUpdateMessage Clone()
        {
            return new TowRawCrossingUIUpdateMessage(this.ItemID, this.TargetControlID, this.SenderID, this.RawCrossing);

        }
    }

    /// <summary>
    /// Elapsed time and rolling lap time start at double.MaxValue, so on a new item any measured
    /// time compares as smaller. The other numbers start at zero.
    /// </summary>
    public class TowSectionCrossingItem
    {
        public double ElapsedTime { get; set; } = double.MaxValue;
        public string SectionName { get; set; }

        public double GapInFront { get; set; }
        
        public double MinimumRollingGapInFront { get; set; }
        public double RollingLapTime { get; set; } = double.MaxValue;
        public int LapNumber { get; set; }
    }
}
