namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// One car in the session data export (JSON).
/// </summary>
public record CarExport(string CarId, string Number, string Team, string Category, int TrackLimitsCount, double? BestLapTime, double? BestRollingLapTime, double? BestTheoreticalLapTime, Dictionary<string, double> BestSectorTimes, Dictionary<string, double> BestSpeedTraps, double? BestXLapsAverage, double? BestXPercentLapsAverage, Dictionary<string, double> BestXSectorTimes, Dictionary<string, double> BestXPercentSectorTimes, Dictionary<string, double> BestXSpeedTrapSpeeds, Dictionary<string, double> BestXPercentSpeedTrapSpeeds, List<LapExport> Laps, List<DriverExport> Drivers, List<StintExport> Stints);
