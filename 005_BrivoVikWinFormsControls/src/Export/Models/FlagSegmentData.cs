using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// One yellow flag segment as the session data repository holds it; the ID is the segment's Guid as a string.
/// </summary>
public class FlagSegmentData
{
    public string Id { get; set; }
    public double StartTime { get; set; }
    public double EndTime { get; set; }
    public string Location { get; set; }
    public eTrackStatus TrackStatus { get; set; }
    public int StartLap { get; set; }
    public int EndLap { get; set; }
}
