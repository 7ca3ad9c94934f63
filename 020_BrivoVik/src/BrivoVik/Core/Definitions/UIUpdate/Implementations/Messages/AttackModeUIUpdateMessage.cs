/*
 * Reports attack-mode usage for one item to a target control: how many attack modes were used, the
 * total time used, and the start time of the current one.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class AttackModeUIUpdateMessage : BaseUIUpdateMessage
    {
        public int NumberOfAttackModesUsed { get; set; }

        public double TotalAttackTimeUsed { get; set; }

        public double? StartTimeOfCurrentAttackMode { get; set; }

        /// <summary>
        /// Leaves the item ID empty and the target and sender as Guid.Empty.
        /// </summary>
        public AttackModeUIUpdateMessage() : base("") { }

        public AttackModeUIUpdateMessage(string anID, Guid aTargetControlID, int numberOfAttackModesUsed, double totalAttackTimeUsed, double? startTimeOfCurrentAttackMode) : base(anID, aTargetControlID, Guid.Empty)
        {
            this.NumberOfAttackModesUsed = numberOfAttackModesUsed;
            this.TotalAttackTimeUsed = totalAttackTimeUsed;
            this.StartTimeOfCurrentAttackMode = startTimeOfCurrentAttackMode;
        }

        public override IUIUpdateMessage Clone()
        {
            // The copy keeps the item, target and the three values. Its sender stays Guid.Empty,
            // and BlackListedIDs goes back to an empty array even if it was set on this message.
            return new AttackModeUIUpdateMessage(this.myItemID, this.myTargetControlID, this.NumberOfAttackModesUsed, this.TotalAttackTimeUsed, this.StartTimeOfCurrentAttackMode);
        }
    }
}
