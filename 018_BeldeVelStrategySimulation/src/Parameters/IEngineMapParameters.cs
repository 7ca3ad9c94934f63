/*
 * Two read-only values per engine map: green fuel consumption and lap time delta.
 */
namespace BeldeVel.StrategySimulation.Parameters;

public interface IEngineMapParameters
{
    double GreenFuelConsumption { get; }
    double LapTimeDelta { get; }
}
