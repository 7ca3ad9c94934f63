/*
 * Whether a lap's data is currently loaded or unloaded.
 */
namespace BrivoVik.WinFormsControls.GpsData;

public enum eLapLoadStatus
{
    Loaded,
    Unloaded
}
