/*
 * Carries a Color for one tyre ID, with an optional target control and Guid.Empty as sender. Color
 * is a struct, so Clone copies its value rather than sharing it.
 */
using System.Drawing;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

public class TyreUIUpdateMessage : BaseUIUpdateMessage
{
    public Color TyreColour { get; set; }

    public TyreUIUpdateMessage() : base("")
    {
    }

    public TyreUIUpdateMessage(string aTyreID, Color aTyreColour) : base((aTyreID))
    {
        TyreColour = aTyreColour;
    }

    public TyreUIUpdateMessage(string aTyreID, Guid aTargetControlID, Color aTyreColour) : base(aTyreID,
        aTargetControlID, Guid.Empty)
    {
        TyreColour = aTyreColour;
    }

    public override Interfaces.IUIUpdateMessage Clone()
    {
        return new TyreUIUpdateMessage(myItemID, myTargetControlID, TyreColour);
    }
}
