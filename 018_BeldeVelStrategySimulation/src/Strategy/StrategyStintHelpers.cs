/*
 * Turns a fuel saving into a lap time delta by linear interpolation over engine map points,
 * clamping to the end points outside their range and returning 0 for no points.
 */
using System.Collections.Generic;
using System.Linq;

namespace BeldeVel.StrategySimulation.Strategy
{
    public static class StrategyStintHelpers
    {
        public static double InterpolateLapTimeFromFuelSaving(double fuelSaving, List<EngineMapDeltaParameters> deltaParameters)
        {
            if (deltaParameters == null || deltaParameters.Count == 0)
                return 0.0;
            if (deltaParameters.First().Target > fuelSaving || deltaParameters.Count == 1)
                return deltaParameters.First().LapTimeDelta;
            if (deltaParameters.Last().Target < fuelSaving)
                return deltaParameters.Last().LapTimeDelta;
            // The bracketing needs the list sorted ascending by Target: x2 is the nearest point at
            // or below fuelSaving, and x1 the nearest at or above. Points at 2 (0.5 s) and 4 (1.5
            // s) with fuelSaving 3 give (3-2)/(2-4)*(0.5-1.5)+0.5 = 1.0.
            EngineMapDeltaParameters x2 = deltaParameters.LastOrDefault(x => x.Target <= fuelSaving);
            EngineMapDeltaParameters x1 = deltaParameters.FirstOrDefault(x => x.Target >= fuelSaving);
            // An exact hit on a Target makes both picks the same point, which would divide by
            // zero, so that point's delta is returned directly.
            if (x2.Target == x1.Target)
                return x2.LapTimeDelta;
            return (fuelSaving - x2.Target) / (x2.Target - x1.Target) * (x2.LapTimeDelta - x1.LapTimeDelta) + x2.LapTimeDelta;
        }
    }
}
