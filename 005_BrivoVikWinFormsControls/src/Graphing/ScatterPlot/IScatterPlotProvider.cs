/*
 * Source of scatter plot values: a reference number, settable driver name and string-keyed
 * doubles.
 */
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot;

public interface IScatterPlotProvider
{
    int ReferenceValue { get; }
    string DriverName { get; set; }
    Dictionary<string, double> Properties { get; }
}
