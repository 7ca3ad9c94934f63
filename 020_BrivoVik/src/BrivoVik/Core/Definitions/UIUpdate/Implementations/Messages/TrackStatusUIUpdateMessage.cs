/*
 * Carries a full-course eTrackStatus together with one zone's name and status and a session time.
 * The full constructor passes "All" to the base. Clone goes through that constructor, so a clone
 * carries "All" whatever base arguments the original was built with.
 */
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

public class TrackStatusUIUpdateMessage : BaseUIUpdateMessage
{
    public eTrackStatus FullCourseStatus { get; set; }
    public string ZoneToUpdate { get; set; }
    public eTrackStatus ZoneStatus { get; set; }
    public double SessionTime { get; set; }

    public TrackStatusUIUpdateMessage() : base("")
    {

    }

    public TrackStatusUIUpdateMessage(eTrackStatus aFullCourseStatus, string aZoneToUpdate, eTrackStatus aZoneStatus, double sessionTime) : base("All")
    {
        FullCourseStatus = aFullCourseStatus;
        ZoneToUpdate = aZoneToUpdate;
        ZoneStatus = aZoneStatus;
        SessionTime = sessionTime;
    }
    public override BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage Clone()
    {
        return new TrackStatusUIUpdateMessage(FullCourseStatus, ZoneToUpdate, ZoneStatus, SessionTime);
    }
    
}
