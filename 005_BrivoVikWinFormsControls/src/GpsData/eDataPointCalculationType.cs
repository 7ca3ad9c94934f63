/*
 * Two ways a data point is calculated: from GPS or timestamp.
 */
namespace BrivoVik.WinFormsControls.GpsData;

public enum eDataPointCalculationType
{
    Gps,
    TimeStamp
}
