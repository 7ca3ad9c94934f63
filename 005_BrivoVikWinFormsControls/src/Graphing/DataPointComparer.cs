/*
 * Orders OxyPlot data points by X alone, so points with equal X compare as equal whatever their Y
 * values.
 */
using OxyPlot;
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Graphing;

public class DataPointComparer : IComparer<DataPoint>
{
    public int Compare(DataPoint x, DataPoint y)
    {
        if (x.X < y.X)
        {
            return -1;
        }
        else if (x.X > y.X)
        {
            return 1;
        }
        return 0;
    }
}
