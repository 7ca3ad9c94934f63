/*
 * Holds a car's qualifying run for the UI: two positions, a warm-up time, four lap times, the
 * total time, gaps to the leader for the first two laps, a message for each of those laps and the
 * attempt number. Times and the attempt number are null when not supplied.
 */
using BrivoVik.Core.Definitions.UIUpdate;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class IndyCarQualifyingUIUpdateMessage : BaseUIUpdateMessage
    {
        public int Position { get; set; }

        public int Position2 { get; set; }

        public double? WarmupTime { get; set; }

        public double? Lap1QualifyingTime { get; set; }

        public double? Lap2QualifyingTime { get; set; }

        public double? Lap3QualifyingTime { get; set; }

        public double? Lap4QualifyingTime { get; set; }

        public double? TotalQualifyingTime { get; set; }

        public double? Lap1DiffToLeader { get; set; }

        public double? Lap2DiffToLeader { get; set; }

        public int? AttemptNumber { get; set; }

        public string Lap1QualifyingMessage { get; set; }
        public string Lap2QualifyingMessage { get; set; }

        /// <summary>
        /// Item ID is empty, the positions are 0 and every nullable value is null.
        /// </summary>
        public IndyCarQualifyingUIUpdateMessage() : base("") { }

        /// <summary>
        /// Parameter order differs from assignment order: the two leader gaps come before the two
        /// messages, and the attempt number comes last. A call with two doubles or two strings
        /// swapped still compiles.
        /// </summary>
        public IndyCarQualifyingUIUpdateMessage(string carID, int position, int position2, double? warmupTime, double? lap1QualifyingTime, double? lap2QualifyingTime, double? lap3QualifyingTime, double? lap4QualifyingTime,
                                                double? totalQualifyingTime, double? lap1DiffToLeader, double? lap2DiffToLeader, string lap1QualifyingMessage, string lap2QualifyingMessage, int? attemptNumber)
            : base(carID)
        {
            Position = position;
            Position2 = position2;
            WarmupTime = warmupTime;
            Lap1QualifyingTime = lap1QualifyingTime;
            Lap2QualifyingTime = lap2QualifyingTime;
            Lap3QualifyingTime = lap3QualifyingTime;
            Lap4QualifyingTime = lap4QualifyingTime;
            TotalQualifyingTime = totalQualifyingTime;
            Lap1QualifyingMessage = lap1QualifyingMessage;
            Lap2QualifyingMessage = lap2QualifyingMessage;
            AttemptNumber = attemptNumber;
            Lap1DiffToLeader = lap1DiffToLeader;
            Lap2DiffToLeader = lap2DiffToLeader;
        }
        public override IUIUpdateMessage Clone()
        {
            // Arguments follow the constructor's order, not the property order. Like the original,
            // the copy is built with the car ID only and no target control.
            return new IndyCarQualifyingUIUpdateMessage(ItemID, Position, Position2, WarmupTime, Lap1QualifyingTime, Lap2QualifyingTime, Lap3QualifyingTime, Lap4QualifyingTime, TotalQualifyingTime, Lap1DiffToLeader, Lap2DiffToLeader, Lap1QualifyingMessage, Lap2QualifyingMessage, AttemptNumber);
        }
    }
}
