/*
 * Carries a TrackDefinition and a sector count. The parameterless constructor uses base ID "All"
 * and leaves zero sectors and a null definition. The other two constructors take an item ID, and
 * one also takes a target control with Guid.Empty as sender.
 */
using BrivoVik.Core.Definitions.DataContainers;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

public class TrackUIUpdateMessage : BaseUIUpdateMessage
{
    /// <summary>
    /// Protected so subclasses can set it; other code can only read it through NumberOfSectors.
    /// </summary>
    protected int myNumberOfSectors;

    public int NumberOfSectors
    {
        get { return myNumberOfSectors; }
    }

    public TrackDefinition TrackDefinition { get; set; }

    public TrackUIUpdateMessage() : base("All")
    {
    }

    public TrackUIUpdateMessage(string anID, int aNumberOfSectors, TrackDefinition aTrackInfo) : base(anID)
    {
        myNumberOfSectors = aNumberOfSectors;
        TrackDefinition = aTrackInfo;
    }

    public TrackUIUpdateMessage(string anID, Guid aTargetControlID, int aNumberOfSectors, TrackDefinition aTrackInfo)
        : base(anID, aTargetControlID, Guid.Empty)
    {
        myNumberOfSectors = aNumberOfSectors;
        TrackDefinition = aTrackInfo;
    }

    /// <summary>
    /// The clone shares the same TrackDefinition object, so changes to it show through both
    /// messages.
    /// </summary>
    public override Interfaces.IUIUpdateMessage Clone()
    {
        return new TrackUIUpdateMessage(myItemID, myTargetControlID, myNumberOfSectors, TrackDefinition);
    }
}
