/*
 * Tells a target control about a pit commit action for a car at a given elapsed time. The car ID
 * goes to the base as the item ID, with Guid.Empty as the sender. CarID is a separate settable
 * property, and Clone takes the car from ItemID rather than from CarID.
 */
using BrivoVik.Core.Definitions.Communication.Implementation.Messages;
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class PitCommitBlendUIUpdateMessage : BaseUIUpdateMessage
    {
        #region Constructors
        public PitCommitBlendUIUpdateMessage() : base("")
        {
        }
        
        public PitCommitBlendUIUpdateMessage(string carId, double elapsedTime, Guid targetControlId, ePitCommitAction pitCommitAction) : base(carId,targetControlId,Guid.Empty)
        {
            PitCommitAction = pitCommitAction;
            ElapsedTime = elapsedTime;
        }

        #endregion

        #region Public Properties

        public string CarID { get; set; }
        public double ElapsedTime { get; set; }

        public ePitCommitAction PitCommitAction { get; set; }

        #endregion
        public override IUIUpdateMessage Clone()
        {
            return new PitCommitBlendUIUpdateMessage(ItemID, ElapsedTime, TargetControlID, PitCommitAction);
        }
    }
}
