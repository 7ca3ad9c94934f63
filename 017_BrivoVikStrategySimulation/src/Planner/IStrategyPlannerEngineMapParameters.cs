/*
 * Adds a display name, a settable Guid and XML saving to engine map parameters.
 */
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.StrategySimulation.Parameters;
using System;

namespace BrivoVik.StrategySimulation.Planner
{
    public interface IStrategyPlannerEngineMapParameters : IEngineMapParameters, ISaveableToXML
    {
        string Name { get; }
        Guid Guid { get; set; }
    }
}
