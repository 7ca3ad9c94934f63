/*
 * An empty class with only a parameterless constructor and no fields or methods.
 */
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.Models;
using BeldeVel.StrategySimulation.Parameters;
using BeldeVel.StrategySimulation.State;
using BeldeVel.StrategySimulation.Strategy;

namespace BeldeVel.StrategySimulation.Models;

public class Traffic
{
    public Traffic()
    {
        
    }
}
