/*
 * Broadcasts changed strategy parameters, either to all items or to one item id. They are a safety
 * car fuel consumption ratio, stint lengths, refuel rates, average lap times and lap time
 * degradation, plus whether they came from a plugin. Clone uses the item-id constructor with the
 * current item id, so the address carries over to the clone.
 */
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TrackPluginStrategyParametersChangedUIUpdateMessage : BaseUIUpdateMessage
    {
        public double SafetyCarFuelConsumptionRatio { get; set; }
        public StrategyParameterContainer<int> StintLengths { get; set; }

        public StrategyParameterContainer<double> RefuelRates { get; set; }
        
        public StrategyParameterContainer<double> AverageLapTimes { get; set; }
        
        public StrategyParameterContainer<double> LapTimeDegradation { get; set; }

        public bool IsFromPlugin { get; set; }


        /// <summary>
        /// The plugin flag is the first argument but the last property assigned. The two
        /// constructors differ only in the item id.
        /// </summary>
        public TrackPluginStrategyParametersChangedUIUpdateMessage(bool isPlugin, double safetyCarFuelConsumptionRatio, StrategyParameterContainer<int> stintLengths, StrategyParameterContainer<double> refuelRates,
            StrategyParameterContainer<double> averageLapTimes, StrategyParameterContainer<double> lapTimeDegradation) : base("All")
        {
            this.SafetyCarFuelConsumptionRatio = safetyCarFuelConsumptionRatio;
            this.StintLengths = stintLengths;
            this.RefuelRates = refuelRates;
            this.AverageLapTimes = averageLapTimes;
            this.LapTimeDegradation = lapTimeDegradation;
            this.IsFromPlugin = isPlugin;
        }

        public TrackPluginStrategyParametersChangedUIUpdateMessage(string anID, bool isPlugin,
            double safetyCarFuelConsumptionRatio, StrategyParameterContainer<int> stintLengths, StrategyParameterContainer<double> refuelRates,
            StrategyParameterContainer<double> averageLapTimes, StrategyParameterContainer<double> lapTimeDegradation) : base(anID)
        {
            this.SafetyCarFuelConsumptionRatio = safetyCarFuelConsumptionRatio;
            this.StintLengths = stintLengths;
            this.RefuelRates = refuelRates;
            this.AverageLapTimes = averageLapTimes;
            this.LapTimeDegradation = lapTimeDegradation;
            this.IsFromPlugin = isPlugin;
        }

        public override IUIUpdateMessage Clone()
        {
            // The four parameter containers are passed by reference, so the clone shares them with
            // the original, and a change to one container shows through both messages.
            return new TrackPluginStrategyParametersChangedUIUpdateMessage(this.myItemID, IsFromPlugin, SafetyCarFuelConsumptionRatio, StintLengths, RefuelRates, AverageLapTimes, LapTimeDegradation);
        }
    }
}
