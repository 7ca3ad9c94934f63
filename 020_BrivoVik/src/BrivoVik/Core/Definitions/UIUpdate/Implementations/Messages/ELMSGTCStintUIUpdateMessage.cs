/*
 * Holds a car's stint plan for one UI control: pit stops left, laps left in the current stint as
 * both a whole and a fractional count, laps in the final stint, and extra text. The car ID becomes
 * the item ID of the base message.
 */
using BrivoVik.Core.Definitions.UIUpdate;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using System;
using System.Reflection.Emit;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class ELMSGTCStintUIUpdateMessage:BaseUIUpdateMessage
    {
        public int NumberOfPitstops { get; set; }
        public int NumberOfLapsLeftInCurrentStint { get; set; }
        public double DecimalNumberOfLapsLeftInCurrentStint { get; set; }
        public int NumberOfLapsInFinalStint { get; set; }
        public string AdditionalInfo { get; set; }

        public ELMSGTCStintUIUpdateMessage(): base("") {}

        /// <summary>
        /// The fractional lap count is the last parameter rather than next to the whole count it
        /// belongs with.
        /// </summary>
        public ELMSGTCStintUIUpdateMessage(string aCarID, Guid aTargetControlID, int aNumPitstops, int aNumLapsLeftCurr, int aNumLapsFinalStint, string anAddInfo, double aDecimalNumLapsLeftCurr):base(aCarID, aTargetControlID, Guid.Empty)
        {
            NumberOfPitstops = aNumPitstops;
            NumberOfLapsLeftInCurrentStint = aNumLapsLeftCurr;
            DecimalNumberOfLapsLeftInCurrentStint = aDecimalNumLapsLeftCurr;
            NumberOfLapsInFinalStint = aNumLapsFinalStint;
            AdditionalInfo = anAddInfo;
        }

        public override IUIUpdateMessage Clone()
        {
            // Passes the fractional count last so it matches the constructor.
            return new ELMSGTCStintUIUpdateMessage(myItemID, myTargetControlID ,NumberOfPitstops, NumberOfLapsLeftInCurrentStint, NumberOfLapsInFinalStint, AdditionalInfo, DecimalNumberOfLapsLeftInCurrentStint);
        }
    }
}
