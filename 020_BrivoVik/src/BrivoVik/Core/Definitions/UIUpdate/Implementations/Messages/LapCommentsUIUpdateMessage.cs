/*
 * Carries free-text comments for one lap, identified by LapID, from a source control to a target
 * control. The source control is passed to the base as the sender. Clone reads the public ItemID,
 * TargetControlID and SenderID so that the copy keeps all three.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class LapCommentsUIUpdateMessage : BaseUIUpdateMessage
    {
        public LapCommentsUIUpdateMessage() : base("")
        { 
        }
        public LapCommentsUIUpdateMessage(string aCarID, Guid aTargetControlID, Guid aSourceControlID, Guid aLapID, string aLapComments) : base(aCarID, aTargetControlID,aSourceControlID)
        {
            LapID = aLapID;
            LapComments = aLapComments;
        }

        public Guid LapID { get; set; }
        public string LapComments { get; set; }

        public override IUIUpdateMessage Clone()
        {
            return new LapCommentsUIUpdateMessage(ItemID, TargetControlID, SenderID, LapID, LapComments);
        }
    }
}
