/*
 * Contract for a safety car model: whether the pit lane is open, whether a car has caught it, and
 * how long catching it takes.
 */
using BeldeVel.StrategySimulation.Parameters;
using BeldeVel.StrategySimulation.State;
using BeldeVel.StrategySimulation.Strategy;

namespace BeldeVel.StrategySimulation.Models;

public interface ISafetyCars
{
    bool PitOpen { get; }
    bool CaughtSafetyCar( double position );
    double TimeToCatchNextSafetyCar( double distance, double lapTime, double lapTimeChangePerLap );
}
