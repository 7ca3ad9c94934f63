/*
 * A UI update message carries item, sender and target IDs plus the control IDs it is kept from;
 * Clone returns a copy.
 */
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Interfaces
{
    public interface IUIUpdateMessage
    {
        string ItemID { get; }
        Guid SenderID { get; }
        Guid TargetControlID { get; set; }
        Guid[] BlackListedIDs { get; set; }
        IUIUpdateMessage Clone();
    }
}
