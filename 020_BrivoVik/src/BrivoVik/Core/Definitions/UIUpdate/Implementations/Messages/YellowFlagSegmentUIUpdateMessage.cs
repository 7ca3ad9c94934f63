/*
 * Carries one track-status segment identified by its own Guid: its eTrackStatus, start and end
 * session times, a location, start and end lap numbers, optional start and end times of day, and
 * an IsLastMessage flag. The first non-default constructor forwards to the second, which passes
 * "All" and Guid.Empty as sender to the base.
 */
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

public class YellowFlagSegmentUIUpdateMessage : BaseUIUpdateMessage
{
    public Guid ID { get; set; }
    public eTrackStatus TrackStatus { get; set; }
    public double StartTime { get; set; }
    public double EndTime { get; set; }
    public string Location { get; set; }
    
    public int StartLapNumber { get; set; }

    public int EndLapNumber{ get; set; }
    
    /// <summary>
    /// Both time-of-day properties start at -1.0, the same value the constructors use when no time
    /// of day is passed, so the parameterless constructor yields the same defaults.
    /// </summary>
    public double StartTimeOfDay { get; set; } = -1.0;
    
    public double EndTimeOfDay { get; set; } = -1.0;

    public bool IsLastMessage { get; set; }

    public YellowFlagSegmentUIUpdateMessage() : base("")
    {
    }

    /// <summary>
    /// Forwards with IsLastMessage set to false; the named argument sits in its own position, so
    /// the following positional time-of-day arguments still bind in order.
    /// </summary>
    public YellowFlagSegmentUIUpdateMessage(Guid aTargetControlID, Guid anID, eTrackStatus aTrackStatus,
        double aStartTime, double anEndTime, string aLocation, int startLapNumber, int endLapNumber,
        double startTimeOfDay = -1.0, double endTimeOfDay = -1.0) : this(aTargetControlID, anID, aTrackStatus, aStartTime, anEndTime,
        aLocation, startLapNumber, endLapNumber, isLastMessage:false, startTimeOfDay, endTimeOfDay) { }

    public YellowFlagSegmentUIUpdateMessage(Guid aTargetControlID, Guid anID, eTrackStatus aTrackStatus, double aStartTime, double anEndTime, string aLocation,
        int startLapNumber, int endLapNumber, bool isLastMessage, double startTimeOfDay = -1.0, double endTimeOfDay = -1.0 ) : base("All", aTargetControlID, Guid.Empty)
    {
        ID = anID;
        TrackStatus = aTrackStatus;
        StartTime = aStartTime;
        EndTime = anEndTime;
        Location = aLocation;
        StartLapNumber = startLapNumber;
        EndLapNumber = endLapNumber;
        IsLastMessage = isLastMessage;
        StartTimeOfDay = startTimeOfDay;
        EndTimeOfDay = endTimeOfDay;
    }

    public override Interfaces.IUIUpdateMessage Clone()
    {
        return new YellowFlagSegmentUIUpdateMessage(myTargetControlID, ID, TrackStatus, StartTime, EndTime, Location,
            StartLapNumber, EndLapNumber ,IsLastMessage, StartTimeOfDay, EndTimeOfDay);
    }
}
