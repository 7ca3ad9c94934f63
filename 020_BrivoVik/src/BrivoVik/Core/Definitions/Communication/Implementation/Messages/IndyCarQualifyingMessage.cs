/*
 * Carries a car's qualifying progress. It holds two positions, a warmup time, up to four lap times
 * and a total, diffs to the leader and text messages for the first two laps, and an attempt
 * number. Every time and diff is nullable, so a lap not yet run can stay null instead of reading
 * as 0. SerializeMessage and DeserializeMessage throw NotSupportedException; the JSON keys on the
 * properties give the working form.
 */
using System.Text.Json.Serialization;
using BrivoVik.Core.Definitions.Communication.Implementation.Messages;
using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.Definitions.Communication.Implementation.Messages
{
    /// <summary>
    /// Used for information on how the car progresses in the session. Allows sending both best laps since the last session start, sector times or fastest lap time.  This should not be used to update the fastest lap overall.
    /// <br />
    /// Suggested to be sent after each sector time and lap completion.
    /// </summary>
    [TimingMessage(IndyCarQualifyingMessage.QuMessageType)]
    public class IndyCarQualifyingMessage : BaseTimingMessage
    {
        public const string QuMessageType = "$QU";

        [JsonPropertyName("cid")]
        public string CarId { get; set; }

        /// <summary>
        /// Position and Position2 are plain ints, so a message built without them reads 0, not
        /// missing.
        /// </summary>
        [JsonPropertyName("p")]
        public int Position { get; set; }

        [JsonPropertyName("p2")]
        public int Position2 { get; set; }

        [JsonPropertyName("wt")]
        public double? WarmupTime { get; set; }

        [JsonPropertyName("l1qt")]
        public double? Lap1QualifyingTime { get; set; }

        [JsonPropertyName("l2qt")]
        public double? Lap2QualifyingTime { get; set; }

        [JsonPropertyName("l3qt")]
        public double? Lap3QualifyingTime { get; set; }

        [JsonPropertyName("l4qt")]
        public double? Lap4QualifyingTime { get; set; }

        /// <summary>
        /// Stored as given; nothing here sums the lap times into it.
        /// </summary>
        [JsonPropertyName("tqt")]
        public double? TotalQualifyingTime { get; set; }

        [JsonPropertyName("l1dtl")]
        public double? Lap1DiffToLeader { get; set; }

        [JsonPropertyName("l2dtl")]
        public double? Lap2DiffToLeader { get; set; }

        [JsonPropertyName("l1qm")]
        public string Lap1QualifyingMessage { get; set; }

        [JsonPropertyName("l2qm")]
        public string Lap2QualifyingMessage { get; set; }

        /// <summary>
        /// Nullable, so an unknown attempt count stays null.
        /// </summary>
        [JsonPropertyName("an")]
        public int? AttemptNumber { get; set; }

        public IndyCarQualifyingMessage ()
        {
        }

        /// <summary>
        /// Assigns each argument straight to its property with no checks; carID lands in CarId, and
        /// nulls pass through unchanged.
        /// </summary>
        public IndyCarQualifyingMessage (
            string carID, 
            int position, 
            int position2, 
            double? warmupTime,
            double? lap1QualifyingTime, 
            double? lap2QualifyingTime, 
            double? lap3QualifyingTime, 
            double? lap4QualifyingTime, 
            double? totalQualifyingTime, 
            double? lap1DiffToLeader, 
            double? lap2DiffToLeader, 
            string lap1QualifyingMessage, 
            string lap2QualifyingMessage, 
            int? attemptNumber)
        {
            CarId = carID;
            Position = position;
            Position2 = position2;
            WarmupTime = warmupTime;
            Lap1QualifyingTime = lap1QualifyingTime;
            Lap2QualifyingTime = lap2QualifyingTime;
            Lap3QualifyingTime = lap3QualifyingTime;
            Lap4QualifyingTime = lap4QualifyingTime;
            TotalQualifyingTime = totalQualifyingTime;
            Lap1DiffToLeader = lap1DiffToLeader;
            Lap2DiffToLeader = lap2DiffToLeader;
            Lap1QualifyingMessage = lap1QualifyingMessage;
            Lap2QualifyingMessage = lap2QualifyingMessage;
            AttemptNumber = attemptNumber;
        }

        /// <summary>
        /// Throws NotSupportedException, as does DeserializeMessage below.
        /// </summary>
        public override string SerializeMessage()
        {
            throw new NotSupportedException();
        }

        public override bool DeserializeMessage(string[] messageParams)
        {
            throw new NotSupportedException();
        }
    }
}
