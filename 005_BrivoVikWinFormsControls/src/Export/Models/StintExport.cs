namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// One stint of a car in the session data export (JSON).
/// </summary>
public record StintExport(string StintId, int StintNumber, string DriverId, double StartTime, double EndTime, double DrivingTime, double? BestLapTime, double? BestRollingLapTime, double? BestTheoreticalLapTime, Dictionary<string, double> BestSectorTimes, Dictionary<string, double> BestSpeedTraps, double? BestXLapsAverage, double? BestXPercentLapsAverage, Dictionary<string, double> BestXSectorTimes, Dictionary<string, double> BestXPercentSectorTimes, Dictionary<string, double> BestXSpeedTrapSpeeds, Dictionary<string, double> BestXPercentSpeedTrapSpeeds, double? AverageLapTime, int TotalLaps, int GreenLaps);
