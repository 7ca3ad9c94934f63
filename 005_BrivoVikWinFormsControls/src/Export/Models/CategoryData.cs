namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// What the session data repository holds of one category and who set its best lap.
/// </summary>
public class CategoryData : IBestStatistics
{
    public string CategoryId { get; set; }
    public string CategoryName { get; set; }
    public string BestLapCarId { get; set; }
    public string BestLapDriverId { get; set; }
    public double? BestLapTime { get; set; }
    public double? BestRollingLapTime { get; set; }
    public double? BestTheoreticalLapTime { get; set; }
    public Dictionary<string, double> BestSectorTimes { get; } = new Dictionary<string, double>();
    public Dictionary<string, double> BestSpeedTraps { get; } = new Dictionary<string, double>();
}
