/*
 * Ten result labels numbered 0 to 9 in declaration order, from StayOut to Unknown.
 */
using BeldeVel.StrategySimulation.Parameters;
using BeldeVel.StrategySimulation.State;

namespace BeldeVel.StrategySimulation.Strategy;

public enum ResultType
{
    StayOut,
    PitNow,
    Baseline,
    Fuel,
    Splash,
    FuelAndTyres,
    IMSA,
    Reference,
    ShowOnTop,
    Unknown
}
