/*
 * Car series plot average lap time, base lap time, degradation or lap times.
 */
namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis;

public enum eCarSeriesMode
{
    AverageLapTime,
    BaseLapTime,
    Degradation,
    LapTimes
}
