/*
 * Carries user options under base ID "All": two best-X counts, a moving-average window, a
 * moving-average best-X setting and the SpeedAsLapTime flag. One constructor passes only the base
 * ID. The other also passes a target control ID, with Guid.Empty as the third base argument.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

public class UserOptionsUIUpdateMessage : BaseUIUpdateMessage
{
    public int BestXQuantity { get; set; }

    public int BestXPercentQuantity { get; set; }

    public int MovingAvgWindow { get; set; }

    public int MovingAvgBestX { get; set; }

    public bool SpeedAsLapTime { get; set; }

    public UserOptionsUIUpdateMessage() : base("")
    {
    }

    public UserOptionsUIUpdateMessage(int aBestXQuantity, int aBestXPercentQuantity, int aMovingAvgWindow,
        int aMovingAvgBestX, bool speedAsLapTime) : base("All")
    {
        BestXQuantity = aBestXQuantity;
        BestXPercentQuantity = aBestXPercentQuantity;
        MovingAvgWindow = aMovingAvgWindow;
        MovingAvgBestX = aMovingAvgBestX;
        SpeedAsLapTime = speedAsLapTime;
    }

    public UserOptionsUIUpdateMessage(Guid aTargetControlID, int aBestXQuantity, int aBestXPercentQuantity,
        int aMovingAvgWindow, int aMovingAvgBestX, bool speedAsLapTime) : base("All", aTargetControlID,
        Guid.Empty)
    {
        BestXQuantity = aBestXQuantity;
        BestXPercentQuantity = aBestXPercentQuantity;
        MovingAvgWindow = aMovingAvgWindow;
        MovingAvgBestX = aMovingAvgBestX;
        SpeedAsLapTime = speedAsLapTime;
    }

    /// <summary>
    /// Clone always goes through the target-control constructor, so a copy of a message built
    /// without one carries whatever myTargetControlID held on the original.
    /// </summary>
    public override Interfaces.IUIUpdateMessage Clone()
    {
        return new UserOptionsUIUpdateMessage(myTargetControlID, BestXQuantity, BestXPercentQuantity, MovingAvgWindow,
            MovingAvgBestX, SpeedAsLapTime);
    }
}
