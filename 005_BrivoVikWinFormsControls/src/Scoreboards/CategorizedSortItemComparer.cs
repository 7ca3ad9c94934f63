/*
 * Orders ICategorizedSortItem values by their SortCategory, negating the result for a descending
 * Direction. Direction is read on each call, so it can be changed between sorts.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    public class CategorizedSortItemComparer : IComparer<ICategorizedSortItem>
    {
        #region IComparer Members

        public ListSortDirection Direction
        {
            get;
            set;
        }


        public int Compare(ICategorizedSortItem x, ICategorizedSortItem y)
        {
            if (this.Direction == ListSortDirection.Ascending)
            {
                return x.SortCategory.CompareTo(y.SortCategory);
            }
            else
            {
                return (-1) * x.SortCategory.CompareTo(y.SortCategory);
            }
        }

        #endregion
    }
}
