/*
 * Carries a new eTrackStatus with a session time and a time of day. The full constructor passes
 * "All" to the base. Clone rebuilds the message through that constructor, so a clone always
 * carries "All", even when the original came from the parameterless constructor.
 */
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

public class TrackStatusChangedUIUpdateMessage : BaseUIUpdateMessage
{
    public eTrackStatus TrackStatus { get; set; }
    public double SessionTime { get; set; }
    public double TimeOfDay { get; set; }

    public TrackStatusChangedUIUpdateMessage() : base("")
    {

    }

    public TrackStatusChangedUIUpdateMessage(eTrackStatus trackStatus, double sessionTime, double timeOfDay):base("All")
    {
        TrackStatus = trackStatus;
        SessionTime = sessionTime;
        TimeOfDay = timeOfDay;
    }
    public override BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage Clone()
    {
        return new TrackStatusChangedUIUpdateMessage(TrackStatus, SessionTime, TimeOfDay);
    }
}
