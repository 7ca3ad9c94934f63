/*
 * Keeps per-category gap-graph state: lap and sector reference entries and the lap-down series
 * drawn for the category. Laps are keyed by lap number and created on demand by GetLap(int), while
 * GetLap(double) and GetSector return the last entry whose best elapsed time is not after a given
 * time. ClearData empties these collections, leaving the offsets and yellow fields as they are.
 */
using System.Collections.Generic;
using System.Linq;
using BeldeVel.Core.NETStandard.Graphing;
using OxyPlot.Series;

namespace BrivoVik.WinFormsControls.Graphing
{
    public class GapGraphCategoryItem
    {
        public readonly string Name;
        public double OffsetManual;
        public double LastKnownOffset;
        public bool isYellowAfterManual;
        public List<HHOxyLineSeries> LapDownSeries = new List<HHOxyLineSeries>();
        public List<HHOxyLineSeries> ProjectedLapDownSeries = new List<HHOxyLineSeries>();
        public Dictionary<int, GapGraphCategoryLapItem> Laps = new Dictionary<int, GapGraphCategoryLapItem>();
        /// <summary>
        /// Starts at int.MaxValue until a lap number is assigned.
        /// </summary>
        public int FirstYellowAfterManual = int.MaxValue;
        public List<GapGraphCategorySectorItem> Sectors = new List<GapGraphCategorySectorItem>();
        
        public GapGraphCategoryItem(string name)
        {
            Name = name;
        }

        /// <summary>
        /// Negative numbers give null; any other number returns the stored entry or adds a new one,
        /// so a lookup also grows the dictionary.
        /// </summary>
        public GapGraphCategoryLapItem GetLap(int lapNumber)
        {
            if (lapNumber < 0)
                return null;

            if (!Laps.ContainsKey(lapNumber))
                Laps[lapNumber] = new GapGraphCategoryLapItem(lapNumber);

            return Laps[lapNumber];
        }

        /// <summary>
        /// Returns the last lap in enumeration order with BestElapsedTime at or below the time, or
        /// null. With bests 100, 200, 300 and time 250 it gives the 200 lap if entries enumerate in
        /// that order; unset laps at double.MaxValue never match.
        /// </summary>
        public GapGraphCategoryLapItem GetLap(double elapsedTime)
        {
            if (Laps.Count == 0)
                return null;

            return Laps.Values.LastOrDefault(x=>x.BestElapsedTime <= elapsedTime);
        }
        
        public GapGraphCategorySectorItem GetSector(double elapsedTime)
        {
            if (Sectors.Count == 0)
                return null;

            return Sectors.LastOrDefault(x=>x.BestElapsedTime <= elapsedTime);
        }

        /// <summary>
        /// Points are cleared before the lists are dropped, so any other reference to those series
        /// sees them empty.
        /// </summary>
        public void ClearData()
        {
            foreach (var i in LapDownSeries)
                i.Points.Clear();
            LapDownSeries.Clear();

            foreach (var i in ProjectedLapDownSeries)
                i.Points.Clear();
            ProjectedLapDownSeries.Clear();

            Laps.Clear();
            Sectors.Clear();
        }
    }
}
