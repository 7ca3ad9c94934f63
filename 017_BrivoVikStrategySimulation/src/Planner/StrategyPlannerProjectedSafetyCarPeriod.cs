using System;

using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.StrategySimulation.Planner
{
    /// <summary>
    /// A class representing a projected safety car period within the race.
    /// 
    /// Same as its parent class, but with a number of laps.
    /// </summary>
    public class StrategyPlannerProjectedSafetyCarPeriod
                        : BaseStrategyPlannerProjectedTrackStatus
    {
        public int NumberOfLaps { get; set; }

        /// <summary>
        /// Duration is the lap count times the safety car lap time, e.g. 3 laps at 95.0 give 285.0.
        /// </summary>
        public StrategyPlannerProjectedSafetyCarPeriod(System.Guid anID,
            double aStartTime, int aNumberOfLaps, IStrategyPlannerOptions anOptions)
            : base (anID, eTrackStatus.SafetyCar, aStartTime,
                    aNumberOfLaps * (anOptions.GetDefaultParameters.RaceParameters.SafetyCarLapTime), anOptions)
        {
            // Changing this later does not alter the duration already passed to the base.
            NumberOfLaps = aNumberOfLaps;
        }
    }
}
