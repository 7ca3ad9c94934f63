/*
 * Carries championship settings, namely a flag for changing tyres and refuelling in parallel and
 * an int-keyed points table, as a UI update message.
 */
using System;
using System.Collections.Generic;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class ChampionshipParametersUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// Both properties are get-only, so they are fixed at construction; the parameterless
        /// constructor leaves them false and null.
        /// </summary>
        public bool CanChangeTyresAndReFuelInParallel { get; }
        public Dictionary<int, double> ChampionshipPointsStructure { get; }

        public ChampionshipParametersUIUpdateMessage() : base("")
        {

        }

        public ChampionshipParametersUIUpdateMessage(Guid aTargetControlID, Guid aSenderID, bool aCanChangeTyresAndReFuelInParallel, Dictionary<int,double> aChampionshipPointsStructure) : base("All", aTargetControlID, aSenderID)
        {
            CanChangeTyresAndReFuelInParallel = aCanChangeTyresAndReFuelInParallel;
            ChampionshipPointsStructure = aChampionshipPointsStructure;
        }

        /// <summary>
        /// The copy shares the same points dictionary instance.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new ChampionshipParametersUIUpdateMessage(TargetControlID, SenderID, CanChangeTyresAndReFuelInParallel, ChampionshipPointsStructure);
        }
    }
}
