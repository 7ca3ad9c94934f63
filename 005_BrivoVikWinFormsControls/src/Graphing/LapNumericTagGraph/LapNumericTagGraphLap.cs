/*
 * Record for one lap of one car: identity, timing, driver and flag state, plus any numeric tag
 * values received for it. The graph control creates it from a lap message and fills
 * LapNumericTagValues as tag messages arrive.
 */
using System;
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Graphing.LapNumericTagGraph
{
    public class LapNumericTagGraphLap
    {
        public LapNumericTagGraphCar Car { get; set; }
        public Guid LapID { get; set; }
        public int LapNumber { get; set; }
        public int StintLapNumber { get; set; }

        public double LapTime { get; set; }

        public string DriverName { get; set; }
        public bool IsInOutLap { get; set; }
        public bool IsYellow {  get; set; }

        public double WtAvg {  get; set; }    
        public double EclAvg { get; set; }
        public double Speed { get; set; }
        public double Str { get; set; }

        /// <summary>
        /// Keyed by tag type ID; each entry holds the latest value received for that tag on this
        /// lap.
        /// </summary>
        public Dictionary<Guid, double> LapNumericTagValues { get; } = [];

        /// <summary>
        /// The constructor copies each argument as given; isInOut arrives already combined from the
        /// in-lap and out-lap flags. WtAvg, EclAvg, Speed and Str are not set here and stay 0 until
        /// assigned.
        /// </summary>
        public LapNumericTagGraphLap(LapNumericTagGraphCar car, Guid lapId, int lapNumber, int stintLapNumber, double lapTime, string driverName, bool isInOut, bool isYellow)
        {
            Car = car;
            LapID = lapId;
            LapNumber = lapNumber;
            StintLapNumber = stintLapNumber;
            LapTime = lapTime;
            DriverName = driverName;
            IsInOutLap = isInOut;
            IsYellow = isYellow;
        }
    }
}
