/*
 * Holds one stint's span, driving time, lap counts and best statistics. StartTime, EndTime and
 * DrivingTime are plain doubles that start at zero, while AverageLapTime and the best times are
 * nullable and stay null until set.
 */
namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// What the session data repository holds of one stint.
/// </summary>
public class StintData : IBestStatistics, IBestXStatistics
{
    /// <summary>
    /// StintId is a Guid here but a string in StintExport.
    /// </summary>
    public Guid StintId { get; set; }
    public int StintNumber { get; set; }
    public string DriverId { get; set; }
    public double StartTime { get; set; }
    public double EndTime { get; set; }
    public double DrivingTime { get; set; }
    public double? AverageLapTime { get; set; }
    public int TotalLaps { get; set; }
    public int GreenLaps { get; set; }
    public double? BestLapTime { get; set; }
    public double? BestRollingLapTime { get; set; }
    public double? BestTheoreticalLapTime { get; set; }
    /// <summary>
    /// The dictionaries are get-only and created with the stint, so they are filled in place and
    /// are never null.
    /// </summary>
    public Dictionary<string, double> BestSectorTimes { get; } = new Dictionary<string, double>();
    public Dictionary<string, double> BestSpeedTraps { get; } = new Dictionary<string, double>();
    public double? BestXLapsAverage { get; set; }
    public double? BestXPercentLapsAverage { get; set; }
    public Dictionary<string, double> BestXSectorTimes { get; } = new Dictionary<string, double>();
    public Dictionary<string, double> BestXPercentSectorTimes { get; } = new Dictionary<string, double>();
    public Dictionary<string, double> BestXSpeedTrapSpeeds { get; } = new Dictionary<string, double>();
    public Dictionary<string, double> BestXPercentSpeedTrapSpeeds { get; } = new Dictionary<string, double>();
}
