using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    /// <summary>
    /// This is a simple list sorter that can be used for sorting AdvBindingList like the scoreboards use, where the property bound to the Datagrid 
    /// implements one the the IComparable interfaces </summary>
    public class DefaultScoreboardSorter : IDirectionalComparer, System.Collections.Generic.IComparer<object>
    {
        /// <summary>
        /// Sorts ascending by default.
        /// </summary>
        public DefaultScoreboardSorter()
        {
            this.Direction = ListSortDirection.Ascending;
        }

        public DefaultScoreboardSorter(ListSortDirection aDirection)
        {
            this.Direction = aDirection;
        }

        #region IComparer Members
        public ListSortDirection Direction
        {
            get;
            set;
        }

        /// <summary>
        /// This is the method that is called by the List during sorting it must return -1 to 1 based on the relative order of x to y, And -1 o 1 will reverse the 
        /// sorting because of the implementationin the AdvBindingList </summary>
        public int Compare(object x, object y)
        {
            // Ascending puts null before non-null values. The sign flips for descending, so if the
            // list negates results for descending, nulls stay first either way.
            if (x is null && y is null) //deal with null values
            {
                return 0;
            }
            if (x is not null && y is null) //place a null value before a non null value
            {
                if (this.Direction == ListSortDirection.Ascending)
                {
                    return 1;
                }
                else
                {
                    return -1;
                }
            }
            if (x is null && y is not null) //place a null value before a non null value
            {
                if (this.Direction == ListSortDirection.Ascending)
                {
                    return -1;
                }
                else
                {
                    return 1;
                }
            }

            #region common types of comparison
            // Section added to deal with sorting of scalar data types (do a standard sort in these cases since there should be no null values)
            if ((x is int) && (y is int))
            {
                int carX = System.Convert.ToInt32(x);
                return carX.CompareTo(System.Convert.ToInt32(y));
            }
            else if ((x is TimeDataType) && (y is TimeDataType))
            {
                return ((TimeDataType)x).CompareTo((TimeDataType)y, this.Direction);
            }
            // treat blank and "--" values in columns as empty
            else if ((string.IsNullOrEmpty(x.ToString()) & string.IsNullOrEmpty(y.ToString())) || (x.ToString() == "--" & y.ToString() == "--"))
            {
                return 0;
            }
            else if ((string.IsNullOrEmpty(x.ToString()) & y.ToString() == "--") || (x.ToString() == "--" & string.IsNullOrEmpty(y.ToString())))
            {
                if (this.Direction == ListSortDirection.Ascending)
                {
                    return 1;
                }
                else
                {
                    return -1;
                }
            }
            else if (string.IsNullOrEmpty(x.ToString()) || x.ToString() == "--")
            {
                if (this.Direction == ListSortDirection.Ascending)
                {
                    return 1;
                }
                else
                {
                    return -1;
                }
            }
            else if (string.IsNullOrEmpty(y.ToString()) || y.ToString() == "--")
            {
                if (this.Direction == ListSortDirection.Ascending)
                {
                    return -1;
                }
                else
                {
                    return 1;
                }
            }
            #endregion common types of comparison

            #region non scalar types or default to standard sorting
            //Use a standard string sort if these objects are not comparable or not non null and non zero length
            else if (!double.TryParse(x.ToString(), out _) ||
                     !double.TryParse(y.ToString(), out _)) 
            {
                if (string.IsNullOrEmpty(x.ToString()))
                {
                    if (this.Direction == ListSortDirection.Ascending)
                    {
                        return 1;
                    }
                    else
                    {
                        return -1;
                    }
                }

                else if (string.IsNullOrEmpty(y.ToString()))
                {
                    if (this.Direction == ListSortDirection.Ascending)
                    {
                        return -1;
                    }
                    else
                    {
                        return 1;
                    }
                }
                else
                {
                    return string.Compare(x.ToString(), y.ToString());
                }
            }
            else
            {
                // Numeric text is compared by value. Example: "9" sorts before "10" here, while a
                // text comparison would put "10" first.
                return System.Convert.ToDouble(x).CompareTo(System.Convert.ToDouble(y));
            }
            #endregion non scalar types or default to standard sorting
        }
        #endregion IComparer Members
    }
}
