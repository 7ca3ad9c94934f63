/*
 * Bundles a gap lookup keyed by double, a drawing colour and a car identifier into one mutable
 * item; the dictionary is stored by reference, so it stays shared with the caller.
 */
using System.Drawing;
using System.Collections.Generic;

namespace BrivoVik.StrategySimulation.Planner
{
    public class DegradationResultItem
    {
        public DegradationResultItem(Dictionary<double, double> gapLookUp,
            Color strategyColor, string carId)
        {
            GapLookUp = gapLookUp;
            StrategyColor = strategyColor;
            CarId = carId;
        }

        public Dictionary<double, double> GapLookUp { get; set; }
        public Color StrategyColor { get; set; }
        public string CarId { get; set; }
    }
}
