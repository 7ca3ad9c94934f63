namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// One driver of a car in the session data export (JSON).
/// </summary>
public record DriverExport(string DriverId, string DriverName, double DriveTime, int TrackLimitsCount, double? BestLapTime, double? BestRollingLapTime, double? BestTheoreticalLapTime, Dictionary<string, double> BestSectorTimes, Dictionary<string, double> BestSpeedTraps, double? BestXLapsAverage, double? BestXPercentLapsAverage, Dictionary<string, double> BestXSectorTimes, Dictionary<string, double> BestXPercentSectorTimes, Dictionary<string, double> BestXSpeedTrapSpeeds, Dictionary<string, double> BestXPercentSpeedTrapSpeeds, int TotalLaps);
