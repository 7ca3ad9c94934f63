using System;

namespace BrivoVik.Core.Definitions.Communication.SwissTimingKafka;

/// <summary>
/// One event of a session's event stream. Each detail (Flag, Competitor, Passing, PitStop, Sector,
/// Lap, Message, Speed, TrackLimitDetail, InvalidationDetail) is null when the event does not carry
/// it.
/// </summary>
public class SessionEvent : SessionItemBase
{
    public string Id { get; set; }

    public bool Disabled { get; set; }

    public DateTimeOffset RealTime { get; set; }

    public TimeSpan RaceTime { get; set; }

    public SessionFlagEventDetail Flag { get; set; }

    public CompetitorEventDetail Competitor { get; set; }

    public PassingEventDetail Passing { get; set; }

    public PitStopEventDetail PitStop { get; set; }

    public SectorEventDetail Sector { get; set; }

    public LapEventDetail Lap { get; set; }

    public MessageEventDetail Message { get; set; }

    public SpeedEventDetail Speed { get; set; }

    public TrackLimitEventDetail TrackLimitDetail { get; set; }

    public InvalidationEventDetail InvalidationDetail { get; set; }

    public enum FlagType
    {
        Green,
        FullCourseYellow,
        Safety,
        Code60,
        CheckeredFlag,
        RedA,
        RedB
    }

    /// <summary>
    /// What a flag covers: one competitor, the whole track, a sector or a corner.
    /// </summary>
    public enum FlagTrackElementType
    {
        Competitor,
        Track,
        Sector,
        CornerNumber
    }

    public enum PitStopType
    {
        Enter,
        Exit
    }

    public class SessionFlagEventDetail
    {
        public FlagTrackElementType Type { get; set; }

        /// <summary>
        /// The sector, corner or track position the flag stands at, as text.
        /// </summary>
        public string TypeId { get; set; }

        public FlagType Flag { get; set; }
    }

    public class CompetitorEventDetail
    {
        public string SessionCompetitorId { get; set; }

        public string SessionCompetitorDriverId { get; set; }

        public bool IsFinishing { get; set; }
    }

    public class PassingEventDetail
    {
        public string LoopId { get; set; }
    }

    public class PitStopEventDetail
    {
        public PitStopType Type { get; set; }
    }

    public class SectorEventDetail
    {
        /// <summary>
        /// Zero-based sector index.
        /// </summary>
        public int Idx { get; set; }

        public TimeSpan? Time { get; set; }
    }

    public class LapEventDetail
    {
        public TimeSpan Time { get; set; }
    }

    public class MessageEventDetail
    {
        public string Message { get; set; }
    }

    public class SpeedEventDetail
    {
        public double? Speed { get; set; }
    }

    public class TrackLimitEventDetail
    {
        public string TurnId { get; set; }

        public DateTime? IncidentDate { get; set; }
    }

    public class InvalidationEventDetail
    {
        public bool Invalid { get; set; }

        public DateTime? IncidentDate { get; set; }
    }
}
