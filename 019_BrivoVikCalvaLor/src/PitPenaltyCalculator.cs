using System.Collections.Generic;
using System.Linq;

namespace BrivoVik.CalvaLor
{
    /// <summary>
    /// Pit laps minus stop time, minus two average lap times (pitLaps − stop − 2 × lap time).
    /// Falls back to the average of the other cars when the car's own data is unavailable.
    /// </summary>
    internal static class PitPenaltyCalculator
    {
        /// <param name="isFallback">True когда взят усреднённый fallback по остальным машинам вместо собственных данных машины.</param>
        public static double? Compute(ReportHistory history, string car, out bool isFallback)
        {
            // Reset first so every exit, including the early null return, reports false.
            isFallback = false;
            if (history == null || string.IsNullOrEmpty(car))
                return null;

            var cfg = PluginSettings.Current;
            int lap = history.GetCurrentLap(car);
            double? lapTime = history.GetAverageLapTime(car, cfg.LapTimeOutlierPercent, lap, cfg.LapTimeAvgWindow);
            double? pitMinusStop = history.GetAveragePitLapsMinusStop(car, lap);

            // Both values are required. If either is missing, the car's own data is dropped
            // entirely. Example: 230 s of pit laps minus stop and a 100 s average lap give 230 −
            // 200 = 30 s.
            if (pitMinusStop.HasValue && lapTime.HasValue)
                return pitMinusStop.Value - (2 * lapTime.Value);

            var fb = Fallback(history, car, cfg);
            // True only when the field average produced a number. Null here means no other car had
            // both values.
            isFallback = fb.HasValue;
            return fb;
        }

        /// <summary>
        /// Average over the other cars that have both a pit value and an average lap time.
        /// </summary>
        private static double? Fallback(ReportHistory history, string excludeCar, PluginConfig cfg)
        {
            var values = new List<double>();
            foreach (var other in history.GetKnownCars())
            {
                // The car's own partial data never feeds its own fallback.
                if (other == excludeCar)
                    continue;

                int lap = history.GetCurrentLap(other);
                double? lapTime = history.GetAverageLapTime(other, cfg.LapTimeOutlierPercent, lap, cfg.LapTimeAvgWindow);
                double? v = history.GetAveragePitLapsMinusStop(other, lap);
                if (lapTime.HasValue && v.HasValue)
                    values.Add(v.Value - (2 * lapTime.Value));
            }

            // A plain mean in which each qualifying car counts once. An empty list gives null
            // instead of letting Average() throw.
            return values.Count > 0 ? (double?)values.Average() : null;
        }
    }
}
