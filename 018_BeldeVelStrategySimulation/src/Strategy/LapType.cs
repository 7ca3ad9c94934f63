namespace BeldeVel.StrategySimulation.Strategy;

/// <summary>
/// In and Out mark the laps entering and leaving the pits. Lap, PitIn and PitOut are the
/// same values under the names the planner uses; PitIn and PitOut are the fuller names.
/// </summary>
public enum LapType
{
    Normal,
    In,
    Out,
    Lap = Normal,
    PitIn = In,
    PitOut = Out
}
