/*
 * Signals a tow reset to all items, optionally for one target control, with no sender; Clone keeps
 * only the target control.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TowResetUIUpdateMessage : BaseUIUpdateMessage 
    {
        /// <summary>
        /// Unlike the other parameterless constructors here, this one sets the item id to "All".
        /// </summary>
        public TowResetUIUpdateMessage(): base("All") 
        {
        }

        public TowResetUIUpdateMessage(Guid aTargetControl) : base("All", aTargetControl, Guid.Empty)
        {
        }

        public override IUIUpdateMessage Clone()
        {
            return new TowResetUIUpdateMessage(this.myTargetControlID);
        }
    }
}
