using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    public class TimeDataTypePropertyInformation
    {
        public PropertyDescriptor PropInfo { get; set; }
        public bool IsList { get; set; }

        public TimeDataTypePropertyInformation(PropertyDescriptor aPropInfo, bool anIsList)
        {
            PropInfo = aPropInfo;
            IsList = anIsList;
        }
    }

    public class ColumnInformationComparer : IComparer<ColumnInformation>
    {
        /// <summary>
        /// Compare to columns for the purpose of sorting the list according to pre-fined criteria
        /// </summary>
        /// <param name="x">First column for comparision</param>
        /// <param name="y">Second column for comparision</param>
        /// <returns>-1 of x is less than y, +1 if x is more than y, 0 if the same</returns>
        public int Compare(ColumnInformation x, ColumnInformation y)
        {
            // Orders columns by where they currently sit and breaks ties by where they are meant
            // to sit. Two columns both at actual index 3, with desired indices 1 and 4, sort as 1
            // then 4. Neither argument may be null, as both are dereferenced.
            if (x.ActualColumnDisplayIndex == y.ActualColumnDisplayIndex)
            {
                return x.DesiredColumnDisplayIndex.CompareTo(y.DesiredColumnDisplayIndex);
            }
            else
            {
                return x.ActualColumnDisplayIndex.CompareTo(y.ActualColumnDisplayIndex);
            }
        }
    }

    /// <summary>
    /// Can only be placed on properties. One property may feed several columns of the given type.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class ColumnTypeAttribute : Attribute
    {

        /// <summary>
        /// This value defines the column type to which the property belongs. More than one column value can be effected by a 
        /// single property, e.g. better, delta can all belong to an avg property and will then all added to the appropiate column
        /// collection. 
        /// </summary>
        public eColumnType ColumnType { get; set; }

        public ColumnTypeAttribute(eColumnType aColumnType)
        {
            ColumnType = aColumnType;
        }
    }

    /// <summary>
    /// Property-only marker that records a Type for the property's update value.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class TimeDataTypeUpdateValueDataTypeAttribute : Attribute
    {
        public TimeDataTypeUpdateValueDataTypeAttribute(Type variableType)
        {
            VariableType = variableType;
        }
        public Type VariableType { get; set; }
    }
}
