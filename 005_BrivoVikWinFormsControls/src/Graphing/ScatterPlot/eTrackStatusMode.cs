/*
 * Track status shown by lap number, by elapsed time, or not.
 */
namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot;

public enum eTrackStatusMode
{
    None,
    ByLapNumber,
    ByElapsedTime
}
