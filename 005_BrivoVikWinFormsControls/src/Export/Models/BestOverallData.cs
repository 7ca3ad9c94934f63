namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// The session's overall bests and who set the best lap.
/// </summary>
public class BestOverallData : IBestStatistics
{
    public string BestCarId { get; set; }
    public string BestDriverId { get; set; }
    public int BestLapNumber { get; set; }
    public double? BestLapTime { get; set; }
    public double? BestRollingLapTime { get; set; }
    public double? BestTheoreticalLapTime { get; set; }
    public Dictionary<string, double> BestSectorTimes { get; } = new Dictionary<string, double>();
    public Dictionary<string, double> BestSpeedTraps { get; } = new Dictionary<string, double>();
}
