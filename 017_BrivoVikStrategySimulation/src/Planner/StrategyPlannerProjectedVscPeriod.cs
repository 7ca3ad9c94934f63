using System;

using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.StrategySimulation.Planner
{
    /// <summary>
    /// A class representing a projected VSC period within the race.
    /// </summary>
    public class StrategyPlannerProjectedVscPeriod
                        : BaseStrategyPlannerProjectedTrackStatus
    {
        /// <summary>
        /// Start time and duration go to the base unchanged, with no lap-based conversion.
        /// </summary>
        public StrategyPlannerProjectedVscPeriod(System.Guid anID, double aStartTime,
            double aDuration, IStrategyPlannerOptions anOptions)
            : base (anID, eTrackStatus.VirtualSafetyCar, aStartTime,
                    aDuration, anOptions)
        {
            
        }
    }
}
