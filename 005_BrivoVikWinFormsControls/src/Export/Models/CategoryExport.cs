namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// One category in the session data export (JSON).
/// </summary>
public record CategoryExport(string CategoryId, string CategoryName, double? BestLapTime, double? BestRollingLapTime, double? BestTheoreticalLapTime, Dictionary<string, double> BestSectorTimes, Dictionary<string, double> BestSpeedTraps, string BestLapCarId, string BestLapDriverId);
