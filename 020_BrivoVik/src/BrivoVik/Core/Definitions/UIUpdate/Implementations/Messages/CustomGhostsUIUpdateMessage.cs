/*
 * Carries a list of custom ghosts for one ID as a UI update message.
 */
using System.Collections.Generic;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

public class CustomGhostsUIUpdateMessage : BaseUIUpdateMessage
{
    /// <summary>
    /// The initializer means the parameterless constructor yields an empty list rather than null;
    /// the other constructor replaces it with the caller's list, which Clone then shares.
    /// </summary>
    public List<CustomGhost> CustomGhosts { get; set; } = new List<CustomGhost>();

    public CustomGhostsUIUpdateMessage() : base("")
    {
    }

    public CustomGhostsUIUpdateMessage(string anID, List<CustomGhost> customGhosts) : base(anID)
    {
        CustomGhosts = customGhosts;
    }

    public override IUIUpdateMessage Clone()
    {
        return new CustomGhostsUIUpdateMessage(myItemID, CustomGhosts);
    }
}
