/*
 * Plot axis choice between time and distance.
 */
namespace BrivoVik.WinFormsControls.GpsData;

public enum ePlotMode
{
    Time,
    Distance
}
