/*
 * Holds one point's optional X and Y values, a reference number and optional per-axis providers; a
 * point counts as defined only when X and Y are both present.
 */
using OxyPlot;


namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot;

public class DataPointContainer(
    double? x,
    double? y,
    int referenceNumber,
    IScatterPlotProvider? xProvider,
    IScatterPlotProvider? yProvider)
{
    public int ReferenceNumber { get; set; } = referenceNumber;
    public double? X { get; set; } = x;
    public double? Y { get; set; } = y;

    /// <summary>
    /// The constructor does not set this, so it stays default(DataPoint) until a caller assigns it.
    /// </summary>
    public DataPoint DataPoint { get; set; }

    public IScatterPlotProvider? XProvider { get; } = xProvider;

    public IScatterPlotProvider? YProvider { get; } = yProvider;

    public bool IsDefined()
    {
        return X is not null && Y is not null;
    }
}
