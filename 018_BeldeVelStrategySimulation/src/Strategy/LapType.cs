namespace BeldeVel.StrategySimulation.Strategy;

/// <summary>
/// In and Out mark the laps entering and leaving the pits.
/// </summary>
public enum LapType
{
    Normal,
    In,
    Out
}
