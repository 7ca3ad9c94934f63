/*
 * Carries a session length taken from a timing feed to all items, with its target control and
 * sender. The length can be given as hours, laps, a race length mode and a time of day. Each value
 * is nullable and is passed through unchanged, so a null stays null on a clone.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TimingFeedDefinedSessionLengthUIUpdateMessage : BaseUIUpdateMessage
    {
        public double? SessionLengthHours { get; set; }
        
        public int? SessionLengthLaps { get; set; }
        
        public eRaceLengthMode? RaceLengthMode { get; set; }
        
        public TimeSpan? TimeCertainTimeOfDay { get; set; }

        public TimingFeedDefinedSessionLengthUIUpdateMessage() : base("")
        {
        }

        /// <summary>
        /// The laps argument comes before the mode argument even though the assignments run in
        /// another order. Clone passes its values in the signature's order.
        /// </summary>
        public TimingFeedDefinedSessionLengthUIUpdateMessage(Guid aTargetControlID, Guid aSenderID, double? sessionLengthHours, int? sessionLengthLaps, eRaceLengthMode? raceLengthMode, TimeSpan? timeCertainTimeOfDay) : base("All", aTargetControlID, aSenderID)
        {
            SessionLengthHours = sessionLengthHours;
            RaceLengthMode = raceLengthMode;
            SessionLengthLaps = sessionLengthLaps;
            TimeCertainTimeOfDay = timeCertainTimeOfDay;
        }

        public override IUIUpdateMessage Clone()
        {
            return new TimingFeedDefinedSessionLengthUIUpdateMessage(this.TargetControlID, this.SenderID, this.SessionLengthHours, this.SessionLengthLaps, this.RaceLengthMode, this.TimeCertainTimeOfDay);
        }
    }
}
