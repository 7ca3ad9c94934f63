/*
 * Holds one sector reference point for a category: offset, best elapsed time, yellow flag and the
 * sector's percentage position. The lap-number constructor leaves the other values at their
 * defaults, and the other constructor leaves LapNumber at 0.
 */
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Graphing
{
    public class GapGraphCategorySectorItem : IGapGraphCategoryItem
    {
        #region implementation of IGapGraphCategoryItem

        public double Offset { get; set; }
        /// <summary>
        /// Defaults to double.MaxValue, so GapGraphCategoryItem.GetSector skips an unset sector
        /// unless searching at double.MaxValue.
        /// </summary>
        public double BestElapsedTime { get; set; } = double.MaxValue;
        public bool IsYellow { get; set; }
        public int LapNumber { get; set; }

        #endregion

        public double SectorPercentage;
        public bool isBestChanged;
        public List<double> LapsDownGap = new List<double>();
        public string SectorName = "";

        public GapGraphCategorySectorItem(int lapNumber)
        {
            LapNumber = lapNumber;
        }

        public GapGraphCategorySectorItem(double aSectorPer, double aBest, bool aYellow, double aOffset)
        {
            SectorPercentage = aSectorPer;
            BestElapsedTime =aBest;
            IsYellow = aYellow;
            Offset = aOffset;
        }
    }
}
