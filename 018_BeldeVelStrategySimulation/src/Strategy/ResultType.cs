using BeldeVel.StrategySimulation.Parameters;
using BeldeVel.StrategySimulation.Parameters.IMSA;
using BeldeVel.StrategySimulation.Simulations;
using BeldeVel.StrategySimulation.Simulations.LiARBP;
using BeldeVel.StrategySimulation.State;

namespace BeldeVel.StrategySimulation.Strategy;

/// <summary>
/// The kind of strategy result. Reordering members changes their integer values.
/// </summary>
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
