/*
 * Read-only parameter contract of four doubles and one integer, MaximumStintLength, covering lap
 * time, stop time, yellow fuel factor and tyre degradation.
 */
using BeldeVel.StrategySimulation.Parameters;
using BeldeVel.StrategySimulation.State;
using BeldeVel.StrategySimulation.Strategy;

namespace BeldeVel.StrategySimulation.Parameters;

public interface ITrafficParameters
{
    double BaseLapTime { get; }
    double FullStopTime { get; }
    public int MaximumStintLength { get; }
    public double YellowFuelFactor { get; }

    double TyreDegradation { get; }
}
