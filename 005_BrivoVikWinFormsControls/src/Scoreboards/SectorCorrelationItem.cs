/*
 * A TimeDataType holding one sector value, identified by sector name, index and category
 * (eSectorTypes). The category decides the flags passed to the base constructor and, for speeds
 * and counts, overrides the number format. SectorList2 creates these items, and after sorting it
 * renames each one through UpdatePropertyName.
 */
using BrivoVik.WinFormsControls.Scoreboards;
using BrivoVik.Core.Definitions.Enums;
namespace BrivoVik.WinFormsControls.Scoreboards
{
    public class SectorCorrelationItem : TimeDataType
    {
        private string mySectorName;
        private int mySectorIndex;
        private eSectorTypes mySectorPriority;

        public string SectorName
        {
            get { return mySectorName; }
            set { mySectorName = value; }
        }

        public int SectorIndex
        {
            get { return mySectorIndex; }
        }

        public eSectorTypes SectorPriority
        {
            get { return mySectorPriority; }
        }

        

        /// <summary>
        /// The category sets base flags: the third argument is false only for BestSpeeds and
        /// LastSpeeds, the ninth is true for the four Last categories, and the last is true only
        /// for BestPercentAverageSectorTimes.
        /// </summary>
        public SectorCorrelationItem(string aSectorName, int aSectorIndex, eSectorTypes aSectorPriority, string aPropName): base(aPropName, false, (aSectorPriority!=eSectorTypes.BestSpeeds & aSectorPriority!=eSectorTypes.LastSpeeds),  true, true, "0.000", RefDisplayMode.Value, false, (aSectorPriority==eSectorTypes.LastSectorTimes | aSectorPriority== eSectorTypes.LastSplitTimes | aSectorPriority==eSectorTypes.LastSpeeds | aSectorPriority==eSectorTypes.LastDistanceTimes), false, 5, (aSectorPriority==eSectorTypes.BestPercentAverageSectorTimes))
        {
            mySectorName = aSectorName;
            mySectorIndex = aSectorIndex;
            mySectorPriority = aSectorPriority;
            // Five speed categories show one decimal, no minutes and an inverted heat map; Counts
            // drops decimals and minutes; all others keep "0.000".
            if (mySectorPriority == eSectorTypes.BestSpeeds | mySectorPriority == eSectorTypes.LastSpeeds | mySectorPriority == eSectorTypes.BestAverageSpeeds | mySectorPriority == eSectorTypes.BestPercentAverageSpeeds | mySectorPriority == eSectorTypes.BestInLastSpeeds)
            {
                // If it's a speed, then need to govern the decimal places manually
                myDoubleFormatString = "0.0";
                myIsAllowedMinutes = false;
                InvertHeatMap = true;
            }
            else if (mySectorPriority == eSectorTypes.Counts)
            {
                myNoDecimals = true;
                myIsAllowedMinutes = false;
            }
        }

        /// <summary>
        /// After sorting, SectorList2.RefreshList sets this to its prefix plus the position, e.g.
        /// "Times" at position 2 becomes "Times[2]".
        /// </summary>
        public void UpdatePropertyName(string aString)
        {
            myPropertyName = aString;
        }

        /// <summary>
        /// The copy takes the current property name, so a position-based name set by RefreshList
        /// carries over.
        /// </summary>
        public SectorCorrelationItem Clone()
        {
            return new SectorCorrelationItem(mySectorName, mySectorIndex, mySectorPriority, myPropertyName);
        }
    }

}
