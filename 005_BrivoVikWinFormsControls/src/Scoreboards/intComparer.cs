/*
 * Compares integers in natural order, negating the result when Direction is Descending, so a
 * descending sort puts larger values first.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    public class intComparer : IComparer<int>
    {
        #region IComparer Members

        public ListSortDirection Direction
        {
            get;
            set;
        }


        public int Compare(int x, int y)
        {
            if (this.Direction == ListSortDirection.Ascending)
            {
                return x.CompareTo(y);
            }
            else
            {
                return (-1) * x.CompareTo(y);
            }
        }

        #endregion
    }
}
