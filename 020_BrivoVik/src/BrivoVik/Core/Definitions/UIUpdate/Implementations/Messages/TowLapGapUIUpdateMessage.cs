/*
 * Reports a car's minimum gap on a lap, with a gap type, sent from a source control to a target
 * control. Clone keeps the item, target, sender and all values.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TowLapGapUIUpdateMessage : BaseUIUpdateMessage
    {
        public TowLapGapUIUpdateMessage() : base("")
        {
        }

        /// <summary>
        /// The lapGap argument is stored as MinimumLapGap, and the lap number comes before it in
        /// the signature. Clone passes MinimumLapGap back into the lapGap slot.
        /// </summary>
        public TowLapGapUIUpdateMessage(string aCarID, Guid aTargetControlID, Guid aSourceControlID, int lapNumber, double lapGap, eTowLapGapType gapType) : base(aCarID, aTargetControlID, aSourceControlID)
        {
            MinimumLapGap = lapGap;
            LapNumber = lapNumber;
            GapType = gapType;
        }

        public double MinimumLapGap { get; set; }

        public int LapNumber { get; set; }

        public eTowLapGapType GapType { get; set; }

        public override IUIUpdateMessage Clone()
        {
            return new TowLapGapUIUpdateMessage(this.ItemID, this.TargetControlID, this.SenderID, this.LapNumber, this.MinimumLapGap, this.GapType);
        }
    }
}
