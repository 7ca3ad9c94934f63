/*
 * Gives a planner tyre spec a display name, settable Guid and XML saving.
 */
using BeldeVel.Core.NETStandard.Helpers;
using System;

namespace BrivoVik.StrategySimulation.Planner
{
    public interface IStrategyPlannerTyreSpecParameters : ISaveableToXML
    {
        string Name { get; }
        Guid Guid { get; set; }
    }
}
