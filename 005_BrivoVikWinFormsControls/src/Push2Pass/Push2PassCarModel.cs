using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.LiveCrossingOrder;

namespace BrivoVik.WinFormsControls.Push2Pass;

/// <summary>
/// One car of the push-to-pass dashboard: its overall position, its loop crossings for the
/// track-order sort, and the push-to-pass state of the latest message (a value the message
/// leaves out keeps the one before).
/// </summary>
public class Push2PassCarModel : BaseUICar, IOnTrackOrderedCar
{
    public Push2PassCarModel(string aCarID, Color aCarColour, string aCategoryID, string aTyreManufacturerID)
        : base(aCarID, aCarColour, aCategoryID, aTyreManufacturerID)
    {
    }

    public int Position { get; set; }
    public int? RemainingP2P { get; private set; }
    public int? RemainingPushToPassInCurrentEvent { get; private set; }
    public bool PushToPassActive { get; private set; }

    public int LastSectorIndexCrossing { get; set; }
    public double LastSectorTimeCrossing { get; set; }
    public double SFCrossing1 { get; set; }
    public double SFCrossing2 { get; set; }
    public bool IsStoppedOnTrack { get; set; }

    public void HandlePush2PassMessage(PushToPassUIUpdateMessage message)
    {
        if (message.RemainingP2P.HasValue) RemainingP2P = message.RemainingP2P;
        if (message.RemainingPushToPassInCurrentEvent.HasValue) RemainingPushToPassInCurrentEvent = message.RemainingPushToPassInCurrentEvent;
        if (message.PushToPassActive.HasValue) PushToPassActive = message.PushToPassActive.Value;
    }
}
