using System;
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Graphing
{
    /// <summary>
    /// The category side of the gap graph: the best (leading) elapsed time of each lap and sector
    /// of a category, the yellow reset offset, and the gaps of the laps-down lines.
    /// Under yellow the gaps are reset so the category's leader sits on the zero line: the offset
    /// is the leader's elapsed time minus the reference elapsed time at that point, and it is kept
    /// for the green laps that follow.
    /// </summary>
    public static class GapGraphCalculations
    {
        /// <summary>
        /// Takes a car's lap into the category: keeps the best elapsed time of that lap number,
        /// marks the lap yellow, sets its offset and refills its laps-down gaps.
        /// </summary>
        public static GapGraphCategoryLapItem UpdateCategoryLap(GapGraphCategoryItem category, int lapNumber, double referenceLapTime, double elapsedTime, int numberOfLapsDownToShow, bool yellowLap)
        {
            GapGraphCategoryLapItem lap = category.GetLap(lapNumber);
            if (lap == null)
            {
                return null;
            }

            if (elapsedTime < lap.BestElapsedTime)
            {
                lap.BestElapsedTime = elapsedTime;
            }

            if (yellowLap)
            {
                lap.IsYellow = true;
            }

            lap.Offset = GetOffset(category, lap, lap.BestElapsedTime, referenceLapTime * lapNumber);
            UpdateLapsDown(lap, referenceLapTime, numberOfLapsDownToShow);
            return lap;
        }

        /// <summary>
        /// The gap of a car N laps down (N = 1 to numberOfLapsDownToShow) at this category lap:
        /// the leader's elapsed time against the reference N laps earlier. Double.MaxValue while
        /// the lap has no elapsed time.
        /// </summary>
        public static void UpdateLapsDown(GapGraphCategoryLapItem lap, double referenceLapTime, int numberOfLapsDownToShow)
        {
            lap.LapsDownGap.Clear();
            for (int lapsDown = 1; lapsDown <= numberOfLapsDownToShow; lapsDown++)
            {
                lap.LapsDownGap.Add(lap.BestElapsedTime == Double.MaxValue
                    ? Double.MaxValue
                    : lap.BestElapsedTime - (referenceLapTime * (lap.LapNumber - lapsDown)));
            }
        }

        /// <summary>
        /// Takes a car's sector into the category: the sector of the lap in progress at the
        /// sector's share of the reference lap.
        /// </summary>
        public static GapGraphCategorySectorItem UpdateCategorySector(GapGraphCategoryItem category, int lapNumber, string sectorName, int sectorIndex, double referenceLapTime, Dictionary<string, GapGraphSectorTime> referenceSectorTimes, double sectorExitTime, int numberOfLapsDownToShow, bool yellowLap)
        {
            GapGraphCategoryLapItem lap = category.GetLap(lapNumber);
            if (lap == null)
            {
                return null;
            }

            bool isNew = !lap.Sectors.ContainsKey(sectorIndex);
            GapGraphCategorySectorItem sector = lap.GetSector(sectorIndex);
            if (isNew)
            {
                category.Sectors.Add(sector);
            }

            sector.SectorName = sectorName;
            sector.SectorPercentage = referenceSectorTimes.ContainsKey(sectorName) ? referenceSectorTimes[sectorName].Percentage : 0d;

            sector.isBestChanged = sectorExitTime < sector.BestElapsedTime;
            if (sector.isBestChanged)
            {
                sector.BestElapsedTime = sectorExitTime;
            }

            if (yellowLap)
            {
                sector.IsYellow = true;
            }

            double referenceElapsed = referenceLapTime * (lapNumber + sector.SectorPercentage);
            sector.Offset = GetOffset(category, sector, sector.BestElapsedTime, referenceElapsed);

            sector.LapsDownGap.Clear();
            for (int lapsDown = 1; lapsDown <= numberOfLapsDownToShow; lapsDown++)
            {
                sector.LapsDownGap.Add(sector.BestElapsedTime == Double.MaxValue
                    ? Double.MaxValue
                    : sector.BestElapsedTime - (referenceElapsed - (referenceLapTime * lapsDown)));
            }

            return sector;
        }

        /// <summary>
        /// Works the offset of a stored category lap out again against the (possibly new)
        /// reference lap time; laps are replotted in order, so a green lap takes the offset of
        /// the lap before it. Null when the category has no such lap.
        /// </summary>
        public static GapGraphCategoryLapItem UpdateCategoryLapOffset(GapGraphCategoryItem category, int lapNumber, double referenceLapTime)
        {
            if (!category.Laps.TryGetValue(lapNumber, out GapGraphCategoryLapItem lap))
            {
                return null;
            }

            lap.Offset = lap.IsYellow && lap.BestElapsedTime != Double.MaxValue
                ? lap.BestElapsedTime - (referenceLapTime * lapNumber)
                : PreviousLapOffset(category, lapNumber);
            return lap;
        }

        /// <summary>
        /// As UpdateCategoryLapOffset, for the sector with the given index of a stored lap.
        /// </summary>
        public static GapGraphCategorySectorItem UpdateCategorySectorOffset(GapGraphCategoryItem category, int lapNumber, int sectorIndex, double referenceLapTime)
        {
            if (!category.Laps.TryGetValue(lapNumber, out GapGraphCategoryLapItem lap) || !lap.Sectors.TryGetValue(sectorIndex, out GapGraphCategorySectorItem sector))
            {
                return null;
            }

            sector.Offset = sector.IsYellow && sector.BestElapsedTime != Double.MaxValue
                ? sector.BestElapsedTime - (referenceLapTime * (lapNumber + sector.SectorPercentage))
                : PreviousLapOffset(category, lapNumber);
            return sector;
        }

        private static double PreviousLapOffset(GapGraphCategoryItem category, int lapNumber)
        {
            return category.Laps.TryGetValue(lapNumber - 1, out GapGraphCategoryLapItem previous) ? previous.Offset : 0d;
        }

        /// <summary>
        /// Yellow: the leader's gap to the reference, remembered as the category's last known
        /// offset. Green: the last known offset.
        /// </summary>
        private static double GetOffset(GapGraphCategoryItem category, IGapGraphCategoryItem item, double bestElapsed, double referenceElapsed)
        {
            if (item.IsYellow && bestElapsed != Double.MaxValue)
            {
                double offset = bestElapsed - referenceElapsed;
                category.LastKnownOffset = offset;
                return offset;
            }

            return category.LastKnownOffset;
        }
    }
}
