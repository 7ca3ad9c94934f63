/*
 * Sets one numeric tag on a lap: TagTypeID picks which tag, TagValue holds its number, and LapID
 * names the lap. The sender ID is given to the base, so Clone can pass SenderID back and keep
 * item, target and sender together in the copy.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class LapNumericTagUIUpdateMessage : BaseUIUpdateMessage
    {
        public LapNumericTagUIUpdateMessage() : base("")
        {
        }
        public LapNumericTagUIUpdateMessage(string anID, Guid aTargetControlID,Guid aSenderID, Guid aLapID, Guid aTagTypeID, double aTagValue) : base(anID, aTargetControlID,aSenderID)
        {
            LapID = aLapID;
            TagTypeID = aTagTypeID;
            TagValue = aTagValue;
        }

        public Guid LapID { get; set; }
        public Guid TagTypeID { get; set; }
        public double TagValue { get; set; }

        public override IUIUpdateMessage Clone()
        {
            return new LapNumericTagUIUpdateMessage(myItemID, myTargetControlID,SenderID, LapID, TagTypeID, TagValue);
        }
    }
}
