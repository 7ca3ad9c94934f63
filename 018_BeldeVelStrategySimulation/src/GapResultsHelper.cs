/*
 * Computes time gaps between two simulated strategy results. GetGapBetweenTwoStrategies compares
 * total times, and when lap counts differ it adds the missing laps at the slower result's
 * last-stint average pace. GetGapBetweenTwoStrategiesV2 instead compares end times at the last lap
 * number both results reached, going through GetMaxLapNumberForGap, GetGapAtLapNumber and GetLap.
 * int.MaxValue and double.MaxValue serve as markers for no comparable lap.
 */
using BeldeVel.StrategySimulation.Strategy;
using System;
using System.Linq;

namespace BeldeVel.StrategySimulation
{
    public static class GapResultsHelper
    {
        // This assumes that caller knows which is faster..
        public static double GetGapBetweenTwoStrategies(StrategyResult faster, StrategyResult slower)
        {
            double gap = slower.Time - faster.Time;
            if (faster.NumberOfLaps != slower.NumberOfLaps)
            {
                // Add the missing laps at the average lap time of the slower strategy's last stint
                StrategyResultStint lastSlowerStint = slower.Stints.Last();
                // Example: faster has 50 laps and slower has 48, with a last stint of 900 s over
                // 10 laps, so 2 × 90 = 180 s is added. Last throws if slower has no stints.
                gap += (faster.NumberOfLaps - slower.NumberOfLaps) * (lastSlowerStint.Time / lastSlowerStint.NumberOfLaps);
            }
            return gap;
        }
        public static double GetGapBetweenTwoStrategiesV2(StrategyResult reference, StrategyResult other)
        {
            if (reference.NumberOfLaps == other.NumberOfLaps)
            {
                // With the same lap count the result is the plain time difference, positive when
                // other took longer.
                return other.Time - reference.Time;
            }
            // This check runs before GetMaxLapNumberForGap, which calls Last on both stint lists
            // and would throw on an empty one.
            if(reference.Stints.Count == 0 || other.Stints.Count == 0)
            {
                return double.MaxValue;
            }

            // Example: reference ends at lap 52 and other at lap 50, so the gap is read at lap 50.
            int lastCommonLapNumber = GetMaxLapNumberForGap(reference, other);
            if (lastCommonLapNumber == int.MaxValue)
            {
                return double.MaxValue;
            }
            return GetGapAtLapNumber(reference, other, lastCommonLapNumber);
        }

        public static int GetMaxLapNumberForGap(StrategyResult reference, StrategyResult other)
        {
            // An empty final stint has no last lap number, so int.MaxValue is returned as a
            // marker.
            if (other.Stints.Last().Laps.Count == 0 || reference.Stints.Last().Laps.Count == 0)
            {
                return int.MaxValue;
            }
            return Math.Min(other.Stints.Last().Laps.Last().Number, reference.Stints.Last().Laps.Last().Number);
        }

        public static double GetGapAtLapNumber(StrategyResult reference, StrategyResult other, int lapNumber)
        {
            StrategyResultLap otherLap = GetLap(other, lapNumber);
            StrategyResultLap refLap = GetLap(reference, lapNumber);
            if(otherLap == null || refLap == null)
            {
                return double.MaxValue;
            }
            // Positive when other completed the lap later than reference.
            return otherLap.EndTime - refLap.EndTime;
        }

        public static double GetLapEndTime(StrategyResult result, int lapNumber)
        {
            StrategyResultLap res = GetLap(result, lapNumber);
            if(res == null)
            {
                return double.MaxValue;
            }
            return res.EndTime;
        }

        /// <summary>
        /// Scans the stints in order and returns the first lap with that number, or null if none
        /// has it.
        /// </summary>
        public static StrategyResultLap GetLap(StrategyResult result, int lapNumber)
        {
            foreach (StrategyResultStint stint in result.Stints)
            {
                StrategyResultLap lap = stint.Laps.FirstOrDefault(x => x.Number == lapNumber);
                if (lap != null)
                {
                    return lap;
                }
            }
            return null;
        }
    }
}
