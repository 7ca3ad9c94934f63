/*
 * Carries hand-entered strategy inputs for one item: stint length parameters, refuel rates,
 * average lap times, lap time degradation and a yellow flag scaling factor. The three constructors
 * differ only in what they hand to the base: the item ID alone, the item with target and sender,
 * or these plus an array of blacklisted IDs. All five strategy values are get-only, so they can
 * only be given at construction. Clone uses the fullest constructor and passes the base's
 * BlackListedIDs, so the copy keeps the blacklist.
 */
using BrivoVik.Core.Definitions.DataContainers;
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class ManualStrategyParameterUIUpdateMessage : BaseUIUpdateMessage
    {
        #region Constructors
        public ManualStrategyParameterUIUpdateMessage() : base("")
        {
        }

        /// <summary>
        /// The base receives only the item ID, so the target control, sender and blacklist are
        /// whatever the one-argument base constructor sets.
        /// </summary>
        public ManualStrategyParameterUIUpdateMessage(string anItemID, StrategyParameterContainer<int> aStintLengthParameters, StrategyParameterContainer<double> aRefuelRates, StrategyParameterContainer<double> anAverageLapTimes, double aYellowFlagScalingfactor, StrategyParameterContainer<double> aLapTimeDegradation) : base (anItemID)
        {
            StintLengthParameters = aStintLengthParameters;
            YellowFlagScalingFactor = aYellowFlagScalingfactor;
            LapTimeDegradation = aLapTimeDegradation;
            RefuelRates = aRefuelRates;
            AverageLapTimes = anAverageLapTimes;
        }

        public ManualStrategyParameterUIUpdateMessage(string anItemID, Guid aTargetControlID, Guid aSenderID, StrategyParameterContainer<int> aStintLengthParameters, StrategyParameterContainer<double> aRefuelRates, StrategyParameterContainer<double> anAverageLapTimes, double aYellowFlagScalingfactor, StrategyParameterContainer<double> aLapTimeDegradation)
            : base(anItemID, aTargetControlID, aSenderID)
        {
            StintLengthParameters = aStintLengthParameters;
            YellowFlagScalingFactor = aYellowFlagScalingfactor;
            LapTimeDegradation = aLapTimeDegradation;
            RefuelRates = aRefuelRates;
            AverageLapTimes = anAverageLapTimes;
        }

        /// <summary>
        /// The parameters arrive in the order stint lengths, refuel rates, average lap times,
        /// scaling factor, degradation, but the assignments below run in a different order. Each
        /// assignment is independent of the others, so their order has no effect.
        /// </summary>
        public ManualStrategyParameterUIUpdateMessage(string anItemID, Guid aTargetControlID, Guid aSenderID, Guid[] aBlackListedIDs, StrategyParameterContainer<int> aStintLengthParameters, StrategyParameterContainer<double> aRefuelRates, StrategyParameterContainer<double> anAverageLapTimes, double aYellowFlagScalingfactor, StrategyParameterContainer<double> aLapTimeDegradation)
            : base(anItemID, aTargetControlID, aSenderID, aBlackListedIDs)
        {
            StintLengthParameters = aStintLengthParameters;
            YellowFlagScalingFactor = aYellowFlagScalingfactor;
            LapTimeDegradation = aLapTimeDegradation;
            RefuelRates = aRefuelRates;
            AverageLapTimes = anAverageLapTimes;
        }
        #endregion
        #region Public Properties
        /// <summary>
        /// This is a plain double, while the other four strategy values are
        /// StrategyParameterContainer instances.
        /// </summary>
        public double YellowFlagScalingFactor { get; }

        public StrategyParameterContainer<int> StintLengthParameters { get; }

        public StrategyParameterContainer<double> RefuelRates { get; }

        public StrategyParameterContainer<double> AverageLapTimes { get; }

        public StrategyParameterContainer<double> LapTimeDegradation { get; }
#endregion

        public override IUIUpdateMessage Clone()
        {
            return new ManualStrategyParameterUIUpdateMessage(ItemID, TargetControlID, SenderID, BlackListedIDs, StintLengthParameters, RefuelRates, AverageLapTimes, YellowFlagScalingFactor, LapTimeDegradation);
        }
    }
}
