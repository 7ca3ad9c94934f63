/*
 * Reports a car's best rolling lap for a tow calculation: position, lap number, rolling lap time,
 * elapsed time and minimum gap. The car id becomes the item id and the source control id becomes
 * the sender. Clone keeps both, along with the target control.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TowBestRollingLapUIUpdateMessage : BaseUIUpdateMessage
    {
        public TowBestRollingLapUIUpdateMessage() : base("")
        {
        }

        /// <summary>
        /// Three doubles follow in a fixed order: rolling lap time, elapsed time, then minimum gap.
        /// Clone passes them in that same order.
        /// </summary>
        public TowBestRollingLapUIUpdateMessage(string aCarID, Guid aTargetControlID, Guid aSourceControlID, int position, int lapNumber, double rollingLapTime, double elapsedTime, double minimumGap) : base(aCarID, aTargetControlID, aSourceControlID)
        {
            Position = position;
            LapNumber = lapNumber;
            this.RollingLapTime = rollingLapTime;
            this.ElapsedTime = elapsedTime;
            this.MinimumGap = minimumGap;
        }

        public int Position { get; set; }

        public int LapNumber { get; set; }

        public double RollingLapTime { get; set; }
        
        public double ElapsedTime { get; set; }
        
        public double MinimumGap { get; set; }

        public override IUIUpdateMessage Clone()
        {
            return new TowBestRollingLapUIUpdateMessage(this.ItemID, this.TargetControlID, this.SenderID, this.Position, this.LapNumber, this.RollingLapTime, this.ElapsedTime, this.MinimumGap);
        }
    }
}
