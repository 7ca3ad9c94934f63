namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// The session's overall bests in the session data export (JSON).
/// </summary>
public record BestOverallExport(double? BestLapTime, double? BestRollingLapTime, double? BestTheoreticalLapTime, Dictionary<string, double> BestSectorTimes, Dictionary<string, double> BestSpeedTraps, string BestCarId, string BestDriverId, int BestLapNumber);
