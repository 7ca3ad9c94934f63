/*
 * Read-only view of a car's race progress: pit and finish flags, total and stint distance, stint
 * and lap start times, lap time and its change per lap, and pit-in distance and pit-out time.
 */
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.Parameters;
using BeldeVel.StrategySimulation.State;
using BeldeVel.StrategySimulation.Strategy;

namespace BeldeVel.StrategySimulation.State;

public interface ITrafficState
{
    public bool InPit { get; }
    public bool Finished { get; }
    public double Distance { get; }
    public double StintDistance { get; }
    public double StintStartTime { get; }
    public double LapStartTime { get; }
    double LapTime { get; }
    public double LapTimeChangePerLap { get; }
    public double PitInDistance { get; }
    public double PitOutTime { get; }
}
