/*
 * Holds one car's running figures as mutable properties. Each dictionary is created with the
 * object and has no setter, so code fills it in place and it is never null, while the nullable
 * best times stay null until set.
 */
namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// What the session data repository holds of one car: its bests, laps, drivers and stints, filled by the message processor.
/// </summary>
public class CarData : IBestStatistics, IBestXStatistics
{
    /// <summary>
    /// CarId, Number, Team and Category are plain strings and stay null until set.
    /// </summary>
    public string CarId { get; set; }
    public string Number { get; set; }
    public string Team { get; set; }
    public string Category { get; set; }
    public int TrackLimitsCount { get; set; }
    public double? BestLapTime { get; set; }
    public double? BestRollingLapTime { get; set; }
    public double? BestTheoreticalLapTime { get; set; }
    public Dictionary<string, double> BestSectorTimes { get; } = new Dictionary<string, double>();
    public Dictionary<string, double> BestSpeedTraps { get; } = new Dictionary<string, double>();
    public double? BestXLapsAverage { get; set; }
    public double? BestXPercentLapsAverage { get; set; }
    public Dictionary<string, double> BestXSectorTimes { get; } = new Dictionary<string, double>();
    public Dictionary<string, double> BestXPercentSectorTimes { get; } = new Dictionary<string, double>();
    public Dictionary<string, double> BestXSpeedTrapSpeeds { get; } = new Dictionary<string, double>();
    public Dictionary<string, double> BestXPercentSpeedTrapSpeeds { get; } = new Dictionary<string, double>();
    /// <summary>
    /// Laps are keyed by int, Drivers by string and Stints by Guid; CarExport carries the same
    /// three as lists of LapExport, DriverExport and StintExport.
    /// </summary>
    public Dictionary<int, LapData> Laps { get; } = new Dictionary<int, LapData>();
    public Dictionary<string, DriverData> Drivers { get; } = new Dictionary<string, DriverData>();
    public Dictionary<Guid, StintData> Stints { get; } = new Dictionary<Guid, StintData>();
}
