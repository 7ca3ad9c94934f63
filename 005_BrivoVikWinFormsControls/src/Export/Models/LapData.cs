/*
 * Holds one lap of one car with its position, stint, flag status and timing, plus string-keyed
 * dictionaries of sector times, speed traps and numeric tags.
 */
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// One lap of a car as the session data repository holds it.
/// </summary>
public class LapData
{
    /// <summary>
    /// LapExport has no CarId or LapID field, and it carries StintId and TrackStatus as strings
    /// instead of Guid and eTrackStatus.
    /// </summary>
    public string CarId { get; set; }
    public int LapNumber { get; set; }
    public Guid LapID { get; set; }
    public double LapTime { get; set; }
    public int Position { get; set; }
    public int PositionInClass { get; set; }
    public int NumberOfCarsPassed { get; set; }
    public int NumberOfCarsPassedBy { get; set; }
    public Guid StintId { get; set; }
    public int StintNumber { get; set; }
    public int StintLapNumber { get; set; }
    public bool IsInLap { get; set; }
    public bool IsOutLap { get; set; }
    public eTrackStatus TrackStatus { get; set; }
    public double ElapsedTime { get; set; }
    public string DriverName { get; set; }
    public bool TrackLimits { get; set; }
    public double DrivingTimeForCurrentDriverAtEndOfLap { get; set; }
    public double TimeOfDay { get; set; }
    public bool IsTimeOfDayLocal { get; set; }
    public int LineCrossingOrder { get; set; }
    /// <summary>
    /// The three dictionaries are get-only and created with the lap, so readers need no null check.
    /// </summary>
    public Dictionary<string, double> NumericTags { get; } = new Dictionary<string, double>();
    public Dictionary<string, double> SectorTimes { get; } = new Dictionary<string, double>();
    public Dictionary<string, double> SpeedTraps { get; } = new Dictionary<string, double>();
}
