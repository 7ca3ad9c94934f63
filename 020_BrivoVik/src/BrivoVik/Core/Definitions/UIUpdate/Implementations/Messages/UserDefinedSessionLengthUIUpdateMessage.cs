/*
 * Carries a user-set session length in hours, extra seconds and laps, always under base ID "All".
 * The full constructor passes a real sender Guid to the base, and Clone passes TargetControlID and
 * SenderID back in, so a copy keeps both.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

public class UserDefinedSessionLengthUIUpdateMessage : BaseUIUpdateMessage
{
    public double SessionLengthHours { get; set; }
    public double SessionExtraTimeSeconds { get; set; }
    public int SessionLengthLaps { get; set; }

    public UserDefinedSessionLengthUIUpdateMessage() : base("")
    {
    }

    public UserDefinedSessionLengthUIUpdateMessage(Guid aTargetControlID, Guid aSenderID, double aSessionLengthHours,
        double aSessionExtraTimeSeconds, int sessionLengthLaps) :
        base("All", aTargetControlID, aSenderID)
    {
        SessionLengthHours = aSessionLengthHours;
        SessionExtraTimeSeconds = aSessionExtraTimeSeconds;
        SessionLengthLaps = sessionLengthLaps;
    }

    public override Interfaces.IUIUpdateMessage Clone()
    {
        return new UserDefinedSessionLengthUIUpdateMessage(TargetControlID, SenderID, SessionLengthHours,
            SessionExtraTimeSeconds, SessionLengthLaps);
    }
}
