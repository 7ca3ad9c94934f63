/*
 * Two values telling a Simulation lap apart from a Car one.
 */
namespace BeldeVel.StrategySimulation.Strategy;

public enum LapSource
{
    Simulation,
    Car
}
