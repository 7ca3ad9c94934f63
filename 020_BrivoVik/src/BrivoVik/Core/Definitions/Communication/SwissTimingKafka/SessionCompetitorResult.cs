using System;

namespace BrivoVik.Core.Definitions.Communication.SwissTimingKafka;

/// <summary>
/// A competitor's standing in the session. Times and counts are null until the feed sends them.
/// </summary>
public class SessionCompetitorResult : SessionItemBase
{
    public string CompetitorId { get; set; }

    public string CurrentCompetitorDriverId { get; set; }

    public bool IsRetired { get; set; }

    public int? Rank { get; set; }

    public int? LapsCompleted { get; set; }

    public TimeSpan? LastLapTime { get; set; }

    public TimeSpan? FastestLap { get; set; }

    /// <summary>
    /// The lap number on which FastestLap was set.
    /// </summary>
    public int? FastestLapTimeLap { get; set; }

    public TimeSpan? TotalRaceTime { get; set; }

    public TimeSpan? Gap { get; set; }

    public TimeSpan? Diff { get; set; }
}
