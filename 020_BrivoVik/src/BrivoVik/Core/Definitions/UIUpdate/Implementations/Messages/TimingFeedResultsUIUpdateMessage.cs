/*
 * Carries one item's timing-feed result to a target control: overall and class position, best lap,
 * and gaps to the overall and class leaders, any of which may be null. The sender is always
 * Guid.Empty, and Clone rebuilds the message from the item id and target control with the same
 * five values.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TimingFeedResultsUIUpdateMessage : BaseUIUpdateMessage
    {
        public int? Position { get; set; }
        public int? PositionInClass { get; set; }
        public double? BestLapTime { get; set; }
        public double? GapToLeader { get; set; }
        public double? GapToClassLeader { get; set; }

        public TimingFeedResultsUIUpdateMessage() : base("")
        {
        }

        /// <summary>
        /// The three nullable doubles sit side by side, so swapping the best lap and a gap still
        /// compiles.
        /// </summary>
        public TimingFeedResultsUIUpdateMessage(string anItemID, Guid aTargetControlID, int? position, int? positionInClass, double? bestLapTime, double? gapToLeader, double? gapToClassLeader) : base(
            anItemID, aTargetControlID, Guid.Empty)
        {
            this.Position = position;
            this.PositionInClass = positionInClass;
            this.BestLapTime = bestLapTime;
            this.GapToLeader = gapToLeader;
            this.GapToClassLeader = gapToClassLeader;
        }

        public override IUIUpdateMessage Clone()
        {
            return new TimingFeedResultsUIUpdateMessage(this.ItemID, this.TargetControlID, this.Position,
                this.PositionInClass, this.BestLapTime, this.GapToLeader, this.GapToClassLeader);
        }
    }
}
