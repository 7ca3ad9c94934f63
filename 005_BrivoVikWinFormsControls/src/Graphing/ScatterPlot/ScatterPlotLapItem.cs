/*
 * Defines two scatter-plot data items, one per lap and one per stint, each with a numeric property
 * map and an integer reference value taken from its lap or stint number.
 */
using System;
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot
{
    public class ScatterPlotLapItem : IScatterPlotProvider
    {
        public Guid LapId { get; }
        public Guid StintId { get; }
        public int LapNumber { get; set; }
        public string DriverName { get; set; }
        public bool IsOutLap { get; set; }
        public bool IsInLap { get; set; }
        public bool IsTrackLimits { get; set; }
        /// <summary>
        /// Keyed by property name; the constructor seeds only the lap number entry.
        /// </summary>
        public Dictionary<string, double> Properties { get; } = new();
        public int ReferenceValue => LapNumber;

        public ScatterPlotLapItem(Guid lapId, Guid stintId, int lapNumber)
        {
            LapId = lapId;
            StintId = stintId;
            LapNumber = lapNumber;

            // Initialize some default properties
            Properties["Lap Number"] = lapNumber;
        }
    }

    public class ScatterPlotStintItem : IScatterPlotProvider
    {
        /// <summary>
        /// Starts empty, since this constructor seeds no entries.
        /// </summary>
        public Dictionary<string, double> Properties { get; } = new();

        public ScatterPlotStintItem(int stintNumber)
        {
            StintNumber = stintNumber;
        }

        public int StintNumber { get; set; }
        public string DriverName { get; set; }
        public Guid StintId { get; set; }


        public int ReferenceValue => StintNumber;

    }
}
