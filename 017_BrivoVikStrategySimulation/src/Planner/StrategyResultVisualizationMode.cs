/*
 * Lists the ways a strategy result can be shown.
 */
namespace BrivoVik.StrategySimulation.Planner
{
    public enum StrategyResultVisualizationMode
    {
        GapToBest,
        LapTime,
        FuelLevel,
        Sensitivity
    }
}
