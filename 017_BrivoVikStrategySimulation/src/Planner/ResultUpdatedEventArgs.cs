/*
 * Event argument types that carry strategy results to handlers: one wraps a single
 * StrategyPlannerStrategy, the other a list of them plus a separate reference result.
 */
using System;
using System.Collections.Generic;

namespace BrivoVik.StrategySimulation.Planner
{
    public class ResultUpdatedEventArgs
                : EventArgs
    {
        public StrategyPlannerStrategy Result { get; set; }

        public ResultUpdatedEventArgs(StrategyPlannerStrategy result)
        {
            Result = result;
        }
    }

    public class ResultsUpdatedEventArgs
            : EventArgs
    {
        public List<StrategyPlannerStrategy> Results { get; set; }
        public StrategyPlannerStrategy ReferenceResult { get; set; }

        /// <summary>
        /// Both values are stored as given, so later changes to the list by the raiser are visible
        /// to handlers.
        /// </summary>
        public ResultsUpdatedEventArgs(List<StrategyPlannerStrategy> results, StrategyPlannerStrategy refResult)
        {
            Results = results;
            ReferenceResult = refResult;
        }
    }
}
