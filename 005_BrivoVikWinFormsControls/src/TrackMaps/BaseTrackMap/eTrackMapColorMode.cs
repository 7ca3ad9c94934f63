/*
 * Track map colouring by car, category, tyre, driver, categorisation, or independently.
 */
namespace BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap;

public enum eTrackMapColorMode
{
    Car,
    Category,
    Independent,
    Tyre,
    Driver,
    DriverCategorisation
}
