/*
 * Signals a ghost-sector reset for all items, aimed at the given control when one is supplied.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class GhostSectorResetUIUpdateMessage:BaseUIUpdateMessage
    {
        public GhostSectorResetUIUpdateMessage()
            :base("All")
        { }

        public GhostSectorResetUIUpdateMessage(Guid aControlID)
            : base("All", aControlID, Guid.Empty)
        { 
        }

        public override IUIUpdateMessage Clone()
        {
            // Copies only the target control; the sender is Guid.Empty.
            return new GhostSectorResetUIUpdateMessage(this.myTargetControlID);
        }
    }
}
