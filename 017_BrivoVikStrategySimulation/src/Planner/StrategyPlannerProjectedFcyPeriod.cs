using System;

using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.StrategySimulation.Planner
{
    /// <summary>
    /// A class representing a projected FCY period within the race.
    /// </summary>
    public class StrategyPlannerProjectedFcyPeriod
                        : BaseStrategyPlannerProjectedTrackStatus
    {
        /// <summary>
        /// Duration is passed through unchanged, unlike the safety car period, which derives it
        /// from a lap count.
        /// </summary>
        public StrategyPlannerProjectedFcyPeriod(System.Guid anID, double aStartTime,
            double aDuration, IStrategyPlannerOptions anOptions)
            : base (anID, eTrackStatus.FCYRegular, aStartTime, aDuration, anOptions)
        {
            
        }
    }
}
