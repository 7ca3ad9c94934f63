using BrivoVik.Core.Definitions.Enums;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    /// <summary>
    /// Holds items of every category in one list, kept sorted by category then index. Each item's
    /// property name is this list's name plus its position, e.g. "Sectors[2]", so positions and
    /// names agree only after RefreshList.
    /// </summary>
    public class SectorList2 : List<SectorCorrelationItem>
    {


        private string myPropName;

        public SectorList2(string aPropName)
        {
            myPropName = aPropName;
        }

        public List<string> GetAllSectorNames(eSectorTypes aSectorPriority)
        {
            // Names come back in list order and include the empty names of placeholder items.
            return (from x in this
                    where x.SectorPriority == aSectorPriority
                    select x.SectorName).ToList();
        }

        /// <summary>
        /// Searches the sector list for the given sector and then sets the isCurrent flag to true
        /// </summary>
        public void SetCurrentForSector(string aSectorName, eSectorTypes aSectorPriority)
        {
            // An empty or null name changes nothing. Otherwise, within the category, matching
            // items become current and every other item is cleared, so an unknown name clears the
            // whole category. Other categories are untouched.
            if (!string.IsNullOrEmpty(aSectorName))
            {
                foreach (SectorCorrelationItem aSectorItem in this)
                {
                    if (aSectorItem.SectorPriority == aSectorPriority &&
                        aSectorItem.SectorName == aSectorName)
                    {
                        aSectorItem.SetCurrent(true);
                    }
                    else if (aSectorItem.SectorPriority == aSectorPriority)
                    {
                        aSectorItem.SetCurrent(false);
                    }
                }
            }
        }

        /// <summary>
        /// Searches the sector list for the given sector and then sets its best type
        /// </summary>
        public void SetBestForSector(string aSectorName, eSectorTypes aSectorPriority, eBestType aBestType)
        {
            // An empty or null name changes nothing. Items that do not match keep their best type.
            if (!string.IsNullOrEmpty(aSectorName))
            {
                foreach (SectorCorrelationItem aSectorItem in this)
                {
                    if (aSectorItem.SectorPriority == aSectorPriority &&
                    aSectorItem.SectorName == aSectorName)
                    {
                        aSectorItem.SetBestType(aBestType);
                    }

                }
            }
        }


        /// <summary>
        /// Add a sector time and if required, create it in the list
        /// sometimes the sector is added without a sector name, so in this case store the time with the index
        /// When the name comes it should go in the correct position then
        /// </summary>
        /// <param name="aSectorIndex"></param>
        /// <param name="aSectorTime"></param>
        /// <returns>If new item is added returns true altherwise false</returns>
        public bool AddSectorTime(string aSectorName, int aSectorIndex, eSectorTypes aSectorPriority, double aSectorTime)
        {
            // First check if there is already a column with this name
            if (!string.IsNullOrEmpty(aSectorName))
            {
                // Lookup is by name first, then by index, and only then is a new item added. A
                // name match only updates the value and returns false, because no item was added
                // or renamed.
                foreach (SectorCorrelationItem aSectorItem in this)
                {
                    if (aSectorItem.SectorName == aSectorName && aSectorItem.SectorPriority == aSectorPriority)
                    {
                        aSectorItem.SetValue(aSectorTime);
                        return false;
                    }
                }
            }

            // If not then check if the index exists in the list
            foreach (SectorCorrelationItem aSectorItem in this)
            {
                // Unlike AddSectorTime_LeaveBest, this also matches an item that already has a
                // different name and overwrites that name, possibly with an empty one. True is
                // returned although nothing was added.
                if (aSectorItem.SectorIndex == aSectorIndex && aSectorItem.SectorPriority == aSectorPriority)
                {
                    aSectorItem.SetValue(aSectorTime);
                    aSectorItem.SectorName = aSectorName;
                    return true;
                }
            }

            // If we get here then the name or index don't exist in the list and we will have to add the sector
            SectorCorrelationItem aNewSector = null;
            // Goes through AddNewSector, which sorts the list and fills lower indices with
            // placeholders.
            aNewSector = new SectorCorrelationItem(aSectorName, aSectorIndex, aSectorPriority, myPropName);

            aNewSector.SetValue(aSectorTime);
            AddNewSector(aNewSector, false);
            return true;


        }


        public SectorCorrelationItem GetSectorCorrelationItem(string aSectorName, int aSectorIndex, eSectorTypes aSectorPriority)
        {
            // First check if there is already a column with this name
            if (!string.IsNullOrEmpty(aSectorName))
            {
                // Never returns null: a missing item is created, sorted in and returned.
                foreach (SectorCorrelationItem aSectorItem in this)
                {
                    if (aSectorItem.SectorName == aSectorName && aSectorItem.SectorPriority == aSectorPriority)
                    {
                        return aSectorItem;
                    }
                }
            }

            // If not then check if the index exists in the list
            foreach (SectorCorrelationItem aSectorItem in this)
            {
                if (aSectorItem.SectorIndex == aSectorIndex && aSectorItem.SectorPriority == aSectorPriority)
                {
                    // A match by index renames the item, even to an empty name.
                    aSectorItem.SectorName = aSectorName;
                    return aSectorItem;
                }
            }

            // If we get here then the name or index don't exist in the list and we will have to add the sector
            SectorCorrelationItem aNewSector = null;
            aNewSector = new SectorCorrelationItem(aSectorName, aSectorIndex, aSectorPriority, myPropName);

            AddNewSector(aNewSector, false);
            return aNewSector;
        }

        /// <summary>
        /// LeaveBest always leave the best flag set to true if new data is better 
        /// false--. if new data is better then the best flag is set to false.
        /// </summary>
        /// <param name="aSectorName"></param>
        /// <param name="aSectorIndex"></param>
        /// <param name="aSectorTime"></param>
        /// <returns></returns>
        public bool AddSectorTime_LeaveBest(string aSectorName, int aSectorIndex, eSectorTypes aSectorPriority, double aSectorTime)
        {
            // First check if there is already a column with this name
            if (!string.IsNullOrEmpty(aSectorName))
            {
                foreach (SectorCorrelationItem aSectorItem in this)
                {
                    if (aSectorItem.SectorName == aSectorName && aSectorItem.SectorPriority == aSectorPriority)
                    {
                        aSectorItem.SetValue_LeaveBest(aSectorTime);
                        return false;
                    }
                }
            }

            // If not then check if the index exists in the list
            foreach (SectorCorrelationItem aSectorItem in this)
            {
                // Only unnamed placeholders are matched by index here. A named item at the same
                // index therefore gets a separate item with the same index.
                if (string.IsNullOrEmpty(aSectorItem.SectorName) && aSectorItem.SectorIndex == aSectorIndex && aSectorItem.SectorPriority == aSectorPriority)
                {
                    aSectorItem.SetValue_LeaveBest(aSectorTime);
                    aSectorItem.SectorName = aSectorName;
                    return true;
                }
            }

            // If we get here then the name or index don't exist in the list and we will have to add the sector
            SectorCorrelationItem aNewSector = null;
            aNewSector = new SectorCorrelationItem(aSectorName, aSectorIndex, aSectorPriority, myPropName);

            aNewSector.SetValue_LeaveBest(aSectorTime);
            AddNewSector(aNewSector, false);
            return true;
        }
        /// <summary>
        /// The index in the overall list that will have the time will return -1 if not found
        /// </summary>
        /// <param name="aSectorName"></param>
        /// <param name="aSectorIndex"></param>
        /// <returns></returns>
        public int GetListIndexToAddSectorTime(string aSectorName, int aSectorIndex, eSectorTypes aSectorPriority)
        {
            // First check if there is already a column with this name

            if (!string.IsNullOrEmpty(aSectorName))
            {
                // Returns a position in the whole list, not within a category, or -1 when nothing
                // matches.
                for (int i = 0; i <= this.Count - 1; i++)
                {
                    if (this[i].SectorName == aSectorName && this[i].SectorPriority == aSectorPriority)
                    {
                        return i;
                    }
                }
            }
            // A negative index skips the index search. A match by index renames the item, so this
            // lookup has a side effect.
            if (aSectorIndex >= 0)
            {
                // If not then check if the index exists in the list
                for (int i = 0; i <= this.Count - 1; i++)
                {
                    if (this[i].SectorIndex == aSectorIndex && this[i].SectorPriority == aSectorPriority)
                    {
                        this[i].SectorName = aSectorName;
                        return i;
                    }
                }
            }
            return -1;
        }


        /// <summary>
        /// Adds a new sector in sorted order. Only adds the sector if the sector name isn't already in the list, however if the name is empty and the index
        ///  is also in the list but with a blank name, then add the name to that sector
        /// </summary>
        /// <param name="aSector"></param>
        private void AddNewSector(SectorCorrelationItem aSector, bool suppressSort)
        {
            // First check if the sector is already in the list
            foreach (SectorCorrelationItem aCorrelation in this)
            {
                // An item whose name already exists in its category is dropped. An empty name is
                // not matched here, so unnamed items at other indices can still be added.
                if (!string.IsNullOrEmpty(aSector.SectorName) && aCorrelation.SectorName == aSector.SectorName && aCorrelation.SectorPriority == aSector.SectorPriority)
                {
                    return;
                }
            }

            // Check if the index is in the list
            foreach (SectorCorrelationItem aCorrelation in this)
            {
                // A placeholder at the same index adopts the new name instead of a second item
                // being added.
                if (string.IsNullOrEmpty(aCorrelation.SectorName) && aCorrelation.SectorIndex == aSector.SectorIndex && aCorrelation.SectorPriority == aSector.SectorPriority)
                {
                    aCorrelation.SectorName = aSector.SectorName;
                    return;
                }
            }

            // If we get to here then we need to add the sector
            this.Add(aSector);


            // Add in any sectors up to the current sector index if they do not already exist
            for (int i = 0; i <= aSector.SectorIndex - 1; i++)
            {
                bool aCorrelationFound = false;
                foreach (SectorCorrelationItem aCorrelation in this)
                {
                    if (aCorrelation.SectorIndex == i && aCorrelation.SectorPriority == aSector.SectorPriority)
                    {
                        aCorrelationFound = true;
                        break;
                    }
                }

                if (!aCorrelationFound)
                {
                    this.Add(new SectorCorrelationItem("", i, aSector.SectorPriority, myPropName));
                }
            }


            // With suppressSort the list stays unsorted and the property names stay stale until
            // RefreshList is called.
            if (!suppressSort)
            {
                RefreshList();
            }
        }

        /// <summary>
        /// Resort the list. This is done by 1) a sorter class that sorts into index ordered sectors followed by all other
        /// items after and then a further set of text only entries after that
        /// </summary>
        public void RefreshList()
        {
            // Renumbering must follow the sort, as each name encodes the item's position.
            // List.Sort is not stable, so items with equal category and index may swap.
            this.Sort(new SectorCorrelationItemComparer());
            for (int i = 0; i <= this.Count - 1; i++)
            {
                this[i].UpdatePropertyName(myPropName + "[" + i.ToString() + "]");
            }
        }

        /// <summary>
        /// Adds a new sector to the list. Only adds the sector in sorted order if the sector name isn't already in the list, however if the name is empty and the index
        ///  is also in the list but with a blank name, then add the name to that sector
        /// </summary>
        /// <param name="aSectorName"></param>
        /// <param name="aSectorIndex"></param>
        public void AddNewSector(string aSectorName, int aSectorIndex, eSectorTypes aSectorPriority, bool suppressSort = false)
        {
            // Sorts unless suppressSort is set, which lets callers batch several adds before one
            // RefreshList.
            AddNewSector(new SectorCorrelationItem(aSectorName, aSectorIndex, aSectorPriority, myPropName), suppressSort);
        }

        /// <summary>
        /// Checks if and entry is in the sector list alread.
        /// </summary>
        public bool IsSectorInList(string aSectorName, eSectorTypes aSectorPriority)
        {
            // Exact, case-sensitive match. An empty name matches any placeholder of the category.
            foreach (SectorCorrelationItem mySector in this)
            {
                if (mySector.SectorName == aSectorName && mySector.SectorPriority == aSectorPriority)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Removes all sectors of a certain category from the list.
        /// </summary>
        public void ClearList(eSectorTypes aListCategoryToClear)
        {
            // Walks backwards so RemoveAt does not shift items still to be checked. The remaining
            // property names keep their old positions until RefreshList.
            for (int i = this.Count - 1; i >= 0; i = i + -1)
            {
                if (this[i].SectorPriority == aListCategoryToClear)
                {
                    this.RemoveAt(i);
                }
            }
        }

        /// <summary>
        /// Label word for a category. Everything not listed, Counts included, reads "Last". The
        /// doubled backslashes put single backslashes in the returned text.
        /// </summary>
        public static string GetPWord(eSectorTypes aPriority)
        {
            switch (aPriority)
            {
                case eSectorTypes.BestSectorTimes:
                case eSectorTypes.BestSplitTimes:
                case eSectorTypes.BestSpeeds:
				case eSectorTypes.BestDistanceTimes:
					return "Best";
				case eSectorTypes.BestAverageSectorTimes:
                case eSectorTypes.BestAverageSplitTimes:
				case eSectorTypes.BestAverageSpeeds:
					return "Best \\x Avg";
                case eSectorTypes.BestPercentAverageSectorTimes:
                case eSectorTypes.BestPercentAverageSplitTimes:
                case eSectorTypes.BestPercentAverageSpeeds:
					return "Best \\% Avg";
                case eSectorTypes.BestInLastSectorTimes:
                case eSectorTypes.BestInLastSplitTimes:
				case eSectorTypes.BestInLastSpeeds:
					return "Best \\m in Last \\w";
                default:
                    return "Last";
            }
        }

        /// <summary>
        /// Only sector times and speeds get a prefix. All other categories return an empty string.
        /// </summary>
        public static string GetSPreffix(eSectorTypes aPriority)
        {
            switch (aPriority)

            {
                case eSectorTypes.LastSectorTimes:
                case eSectorTypes.BestSectorTimes:
                    return "S";
                case eSectorTypes.LastSpeeds:
                case eSectorTypes.BestSpeeds:

                    return "Spd";
                default:
                    return "";
            }
        }

        /// <summary>
        /// Typed on TimeDataType, but throws for anything that is not a SectorCorrelationItem.
        /// </summary>
        private class SectorCorrelationItemComparer : IComparer<TimeDataType>
        {

            /// <summary>
            /// Used to provide correct ordering of sectors. First order by sector priority and then if they are the same order by sector index
            /// </summary>
            /// <param name="x"></param>
            /// <param name="y"></param>
            /// <returns></returns>
            public int Compare(TimeDataType x, TimeDataType y)
            {
                if (x is SectorCorrelationItem && y is SectorCorrelationItem)
                {
                    // Categories compare by their enum values, so list order follows the enum's
                    // numbering, then the index within a category.
                    if (((SectorCorrelationItem)x).SectorPriority == ((SectorCorrelationItem)y).SectorPriority)
                    {
                        return ((SectorCorrelationItem)x).SectorIndex.CompareTo(((SectorCorrelationItem)y).SectorIndex);
                    }
                    else
                    {
                        return ((SectorCorrelationItem)x).SectorPriority.CompareTo(((SectorCorrelationItem)y).SectorPriority);
                    }
                }
                else
                {
                    throw new InvalidOperationException("Can only use this comparer to compare SectorCorrelationItem");
                }

            }
        }
    }
}
