/*
 * Where lap GPS data comes from: the database or live.
 */
namespace BrivoVik.WinFormsControls.GpsData;

public enum eLapGpsDataSource
{
    Database,
    Live
}
