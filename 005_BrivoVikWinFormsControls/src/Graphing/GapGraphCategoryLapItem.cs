/*
 * Holds one lap's category reference values: offset, best elapsed time, yellow flag, leader
 * average lap time and sector entries keyed by sector index. The full constructor stores the
 * passed sector dictionary itself, not a copy, so later additions through GetSector also show in
 * the caller's dictionary.
 */
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Graphing
{
    public class GapGraphCategoryLapItem : IGapGraphCategoryItem
    {
        #region implementation of IGapGraphCategoryItem

        public int LapNumber { get; }
        public double Offset { get; set; }
        /// <summary>
        /// double.MaxValue means no best time yet; GapGraphCategoryItem.GetLap(double) cannot match
        /// such a lap for any smaller time.
        /// </summary>
        public double BestElapsedTime { get; set; } = double.MaxValue;
        public bool IsYellow { get; set; }

        #endregion

        public bool UseManualYellow;
        public List<double> LapsDownGap = new List<double>();
        public Dictionary<int, GapGraphCategorySectorItem> Sectors = new Dictionary<int, GapGraphCategorySectorItem>();
        public double LeaderAvgLapTime = double.MaxValue;

        public GapGraphCategoryLapItem(int lapNumber)
        {
            LapNumber = lapNumber;
        }
        public GapGraphCategoryLapItem(int lapNumber, double offset, double bestElapsed, bool isYellow, Dictionary<int, GapGraphCategorySectorItem> aSectList, bool useManualYellow, double avgLapTime)
        {
            LapNumber = lapNumber;
            Offset = offset;
            BestElapsedTime = bestElapsed;
            IsYellow = isYellow;
            Sectors = aSectList;
            UseManualYellow = useManualYellow;
            LeaderAvgLapTime = avgLapTime;
        }

        /// <summary>
        /// A missing index gets a new sector tagged with this lap's number, with its other values
        /// at their defaults.
        /// </summary>
        public GapGraphCategorySectorItem GetSector(int aSectorIndex)
        {
            if (!Sectors.ContainsKey(aSectorIndex))
                Sectors[aSectorIndex] = new GapGraphCategorySectorItem(LapNumber);

            return Sectors[aSectorIndex];
        }
    }
}
