/*
 * Carries a request to mark one lap of one stint as enabled or disabled for calculations.
 * StintAnalysisCar uses StintID to find the stint, and that stint then handles LapID and
 * IsEnabled.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public class LapEnabledUIUpdateMessage : BaseUIUpdateMessage
    {
        public Guid LapID { get; set; }
        public Guid StintID { get; set; }
        public bool IsEnabled { get; set; }

        /// <summary>
        /// Passes an empty item ID and leaves both IDs as Guid.Empty and IsEnabled false until the
        /// properties are set.
        /// </summary>
        public LapEnabledUIUpdateMessage() : base("")
        {
        }

        public LapEnabledUIUpdateMessage(string anItemID,
            Guid aTargetControlID,
            Guid aSenderID,
            Guid aStintID,
            Guid aLapID,
            bool anIsEnabled) : base(anItemID, aTargetControlID, aSenderID)
        {
            this.StintID = aStintID;
            this.LapID = aLapID;
            this.IsEnabled = anIsEnabled;
        }

        public override IUIUpdateMessage Clone()
        {
            // Copies every field, including the base ItemID, TargetControlID and SenderID, into a
            // new message.
            return new LapEnabledUIUpdateMessage(ItemID, TargetControlID, SenderID, StintID, LapID, IsEnabled);
        }
    }
}
