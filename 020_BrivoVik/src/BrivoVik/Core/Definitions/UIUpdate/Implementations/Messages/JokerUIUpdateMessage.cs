/*
 * Reports, for one car and target control, whether a joker lap was taken on a given lap, next to
 * attack-mode timing values. Only the joker flag and the lap number are constructor arguments. The
 * two attack-mode values can only be set through their setters.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class JokerUIUpdateMessage : BaseUIUpdateMessage
    {
        public bool DidJokerLap { get; set; }
        public int LapNumber { get; set; }
        public double TotalAttackTimeUsed { get; set; }
        /// <summary>
        /// This is nullable, and both constructors leave it null until a start time is assigned.
        /// </summary>
        public double? StartTimeOfCurrentAttackMode { get; set; }
        public JokerUIUpdateMessage() : base ("")
        {
        }

        public JokerUIUpdateMessage(string anID,Guid aTargetControlID,bool didJokerLap, int lapNumber) : base(anID,aTargetControlID,Guid.Empty)
        {
            DidJokerLap = didJokerLap;
            LapNumber = lapNumber;
        }

        public override IUIUpdateMessage Clone()
        {
            return new JokerUIUpdateMessage(myItemID,myTargetControlID,DidJokerLap, LapNumber);
        }
    }
}
