namespace BeldeVel.StrategySimulation;

/// <summary>
/// Selects whether the simulator steps by single laps or by whole stints. NormalStep is the
/// lap-by-lap mode under the name Car uses.
/// </summary>
public enum SimulatorStepMode
{
    Lap,
    Stint,
    NormalStep = Lap
}
