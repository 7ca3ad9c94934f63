using BeldeVel.Core.NETStandard.Helpers;
using System;
using System.ComponentModel;

namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot;

/// <summary>
/// Settings persist through ISaveableToXML, and PostprocessDataPoint returns a nullable, so a raw
/// value may map to no point.
/// </summary>
public interface IPlotSeriesSettingsContainer : ISaveableToXML
{
    string CarID { get; set; }
    event EventHandler<PropertyChangedEventArgs> PropertyChanged;
    string Text { get; set; }
    bool BreakLineBetweenNullPoints { get; set; }

    /// <summary>
    /// Used when we are actually building the points for a graph. This allows us to massage the values
    /// if we need to. E.g. divide by ten for a pit window
    /// </summary>
    /// <param name="value"></param>
    /// <returns></returns>
    double? PostprocessDataPoint(double value, bool isY);

    void CopyOptions(IPlotSeriesSettingsContainer source);
}
