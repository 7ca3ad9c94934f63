/*
 * Chooses which input a sweep varies: fuel consumption or tyre degradation.
 */
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.Parameters;
using BeldeVel.StrategySimulation.Strategy;

namespace BeldeVel.StrategySimulation.Sensitivity;

public enum ParameterSweepMode
{
    FuelConsumption,
    TyreDegradation
};
