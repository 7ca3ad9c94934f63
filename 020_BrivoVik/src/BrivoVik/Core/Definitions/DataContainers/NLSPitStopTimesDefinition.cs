/*
 * Maps race situations to pit-stop durations through three integer-keyed tables, which
 * Newtonsoft.Json serializes while leaving FilePath out. GetNLSStopTime picks a table by the
 * remaining session time and the stint, and returns double.MaxValue for any key that is not found.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.DataContainers
{
    /// <summary>
    /// Pit stop duration lookup tables.
    /// </summary>
    public class NLSPitStopTimesDefinition
    {
        [JsonIgnore]
        public string FilePath { get; set; }

        public Dictionary<int, double> StopTimesLookUp { get; set; } = new Dictionary<int, double>();
        public Dictionary<int, double> StopTimesFirstStopLookUp { get; set; } = new Dictionary<int, double>();
        public Dictionary<int, double> StopTimesSecondStopLookUp { get; set; } = new Dictionary<int, double>();

        public NLSPitStopTimesDefinition()
        {
        }

        /// <summary>
        /// Returns the mandatory stop duration (in seconds) for the given car session.
        /// </summary>
        public double GetNLSStopTime(double sessionTimeRemaining, bool isFirstStint, int stintLapNumber)
        {
            // Seconds are floored to whole minutes. For example, 4199 s gives 69 and uses the
            // minute table, while 4200 s gives 70 and moves to the lap-keyed tables.
            int timeInMinutes = (int)System.Math.Floor(sessionTimeRemaining / 60);

            if (timeInMinutes < 70)
            {
                // Zero or negative minutes are looked up as minute 1; for example, -30 s floors to
                // -1 and then becomes 1.
                if (timeInMinutes <= 0) timeInMinutes = 1;
                if (StopTimesLookUp.ContainsKey(timeInMinutes))
                    return StopTimesLookUp[timeInMinutes];
                return double.MaxValue;
            }

            if (isFirstStint)
            {
                if (StopTimesFirstStopLookUp.ContainsKey(stintLapNumber))
                    return StopTimesFirstStopLookUp[stintLapNumber];
                return double.MaxValue;
            }

            if (StopTimesSecondStopLookUp.ContainsKey(stintLapNumber))
                return StopTimesSecondStopLookUp[stintLapNumber];
            return double.MaxValue;
        }
    }
}
