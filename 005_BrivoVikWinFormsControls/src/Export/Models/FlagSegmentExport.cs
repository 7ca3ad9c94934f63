namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// One yellow flag segment in the session data export (JSON); the track status as its text.
/// </summary>
public record FlagSegmentExport(string Id, double StartTime, double EndTime, string Location, string TrackStatus, int StartLap, int EndLap);
