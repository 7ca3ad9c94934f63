namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// One lap in the session data export (JSON); the track status as its text.
/// </summary>
public record LapExport(int LapNumber, double LapTime, int Position, int PositionInClass, int NumberOfCarsPassed, int NumberOfCarsPassedBy, string StintId, int StintNumber, int StintLapNumber, bool IsInLap, bool IsOutLap, string TrackStatus, double ElapsedTime, string DriverName, bool TrackLimits, double DrivingTimeForCurrentDriverAtEndOfLap, double TimeOfDay, bool IsTimeOfDayLocal, int LineCrossingOrder, Dictionary<string, double> NumericTags, Dictionary<string, double> SectorTimes, Dictionary<string, double> SpeedTraps);
