/*
 * Scatter plot data comes per lap, per stint or per lap tag.
 */
namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot;

public enum eScatterPlotDataSource
{
    Lap,
    Stint,
    LapTag
}
