/*
 * Declares what the strategy planner reads for one car: identity, display colour, and engine maps
 * and tyre specs. Engine maps and tyre specs come both as lists and as Guid-keyed dictionaries,
 * each with a default. It also gives the simulation car and race parameters, and XML saving.
 */
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.StrategySimulation;
using BeldeVel.StrategySimulation.Parameters;
using System;
using System.Collections.Generic;

namespace BrivoVik.StrategySimulation.Planner
{
    public interface IStrategyPlannerCarParameters : ISaveableToXML
    {
        Guid Guid { get; }
        string Name { get; }
        System.Drawing.Color Colour { get; }
        Dictionary<Guid, EngineMapParameters> EngineMapDictionary { get; }
        IStrategyPlannerEngineMapParameters DefaultEngineMap { get; }
        IStrategyPlannerTyreSpecParameters DefaultTyreSpec { get; }
        IList<IStrategyPlannerEngineMapParameters> EngineMaps { get; }
        IList<IStrategyPlannerTyreSpecParameters> TyreSpecs { get; }
        Dictionary<Guid, TyreSpecParameters> TyreDictionary { get; }

        SimulationCarParameters CarParameters { get; }
        SimulationRaceParameters RaceParameters { get; }
    }
}
