/*
 * Tells a target control whether the item with the given id made a technical pit stop. The sender
 * is always Guid.Empty, and Clone rebuilds the message from the stored item id, target and flag.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TechnicalPitStopsUIUpdateMessage : BaseUIUpdateMessage
    {
        public bool DidTechnicalPitStop { get; set; }
        
        public TechnicalPitStopsUIUpdateMessage() : base("")
        {
        }

        public TechnicalPitStopsUIUpdateMessage(string anID, Guid aTargetControlID, bool didTechnicalPitStop) : base(anID, aTargetControlID, Guid.Empty)
        {
            DidTechnicalPitStop = didTechnicalPitStop;
        }

        public override IUIUpdateMessage Clone()
        {
            return new TechnicalPitStopsUIUpdateMessage(myItemID, myTargetControlID, DidTechnicalPitStop);
        }
    }
}
