/*
 * Holds a track-map driver's ID, display name, colour and categorisation; the report name starts
 * out equal to the ID.
 */
using System.Drawing;

namespace BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap;

public class BaseTrackMapDriver
{
    public BaseTrackMapDriver(string aDriverID, string aDriverCategorisation)
    {
        DriverID = aDriverID;
        DriverReportName = aDriverID;
        DriverCategorisation = aDriverCategorisation;
    }

    public string DriverID { get; set; }

    public string DriverReportName { get; set; }

    public Color Colour { get; set; }

    public string DriverCategorisation { get; set; } = "";
}
