namespace BeldeVel.StrategySimulation;

/// <summary>
/// Selects whether the simulator steps by single laps or by whole stints.
/// </summary>
public enum SimulatorStepMode
{
    Lap,
    Stint
}
