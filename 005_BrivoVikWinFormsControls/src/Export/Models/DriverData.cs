/*
 * Holds one driver's figures within a car: drive time, lap count and the same best and BestX
 * statistics as CarData, with get-only dictionaries that are filled in place.
 */
namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// What the session data repository holds of one driver of a car, keyed by the driver's name.
/// </summary>
public class DriverData : IBestStatistics, IBestXStatistics
{
    public string DriverId { get; set; }
    public string DriverName { get; set; }
    /// <summary>
    /// DriveTime and TotalLaps are plain numbers that start at zero, unlike the best times, which
    /// stay null until a value is set.
    /// </summary>
    public double DriveTime { get; set; }
    public int TrackLimitsCount { get; set; }
    public int TotalLaps { get; set; }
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
}
