/*
 * Sweeps one strategy input over a range: a ParameterSweep keeps the sweep mode and the race and
 * car parameters it is built with, and Run takes a strategy plan, a track status timeline, a min,
 * a max and a step count. The result type holds a list of points, each pairing a swept value with
 * a StrategyResult.
 */
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.Strategy;

namespace BeldeVel.StrategySimulation.Sensitivity;

public class ParameterSweep
{
    ParameterSweepMode _mode;

    SimulationRaceParameters _raceParameters;
    SimulationCarParameters _carParameters;

    public ParameterSweep(
        ParameterSweepMode mode,
        SimulationRaceParameters raceParameters,
        SimulationCarParameters carParameters)
    {
        _mode = mode;
        _raceParameters = raceParameters;
        _carParameters = carParameters;
    }

    public ParameterSweepResult Run(StrategyPlan strategy, List<TrackStatusChange> status, double min, double max, int steps)
    {
        // Spreads steps values evenly from min to max, both included: min 0, max 10 and steps 5
        // give 0, 2.5, 5, 7.5 and 10.
        var points = Enumerable
            .Range(0, steps)
            .Select(i => min + (max - min) * ((double)i / (steps - 1)))
            .ToList();

        return new ParameterSweepResult(new());
    }
}

public class ParameterSweepResult
{
    public ParameterSweepResult(List<ParameterSweepResultPoint> points)
    {
        Points = points;
    }

    public List<ParameterSweepResultPoint> Points { get; }
}

public class ParameterSweepResultPoint
{
    public ParameterSweepResultPoint(double point, StrategyResult result)
    {
        Point = point;
        Result = result;
    }

    public double Point { get; }
    public StrategyResult Result { get; }
}
