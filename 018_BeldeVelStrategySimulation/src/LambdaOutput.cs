/*
 * Pairs a list of strategy results with a Dur value; the constructor sets both, and both stay
 * publicly writable.
 */
using BeldeVel.StrategySimulation.Strategy;
using System.Collections.Generic;

namespace BeldeVel.StrategySimulation
{
    public class LambdaOutput
    {
        public LambdaOutput(List<StrategyResult> res, double dur)
        {
            this.Res = res;
            this.Dur = dur;
        }

        public List<StrategyResult> Res { get; set; }
        public double Dur { get; set; }
    }
}
