/*
 * Keeps a line series, scatter series that mirror its points, and the DataPointContainer list
 * behind them. Adding a point writes a copy to the line series and to each scatter series.
 * ClearAllSeries leaves DataPoints intact; ClearAllData empties both.
 */
using OxyPlot;
using OxyPlot.Series;
using BeldeVel.Core.NETStandard.Graphing;

namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot;

public class SeriesContainer
{
    public HHOxyLineSeries? Series { get; set; }

    public List<ScatterSeries> ScatterSeriesToModify { get; } = [];
    public List<DataPointContainer> DataPoints { get; set; } = [];

    public void ClearAllSeries()
    {
        Series.Points.Clear();
        
        foreach (var series in ScatterSeriesToModify)
        {
            series.Points.Clear();
        }
    }

    public void ClearAllData()
    {
        ClearAllSeries();
        DataPoints.Clear();
    }

    public void AddUndefinedPoint(int referenceNumber)
    {
        // X and Y are null, so IsDefined returns false; the entry holds a reference number without
        // drawing anything.
        DataPoints.Add(new DataPointContainer(null, null, referenceNumber, null, null));
    }

    public void AddPointToSeries(DataPoint dataPoint)
    {
        Series.Points.Add(new DataPoint(dataPoint.X, dataPoint.Y));
        
        foreach (var series in ScatterSeriesToModify)
        {
            series.Points.Add(new ScatterPoint(dataPoint.X, dataPoint.Y));
        }
    }

    public bool RemoveDataPoint(int referenceNumber)
    {
        // Removes every entry with that number, duplicates included; returns true if at least one
        // was removed.
        return DataPoints.RemoveAll(x => x.ReferenceNumber == referenceNumber) > 0;
    }
}
