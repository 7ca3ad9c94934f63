/*
 * Speed source choices whose Display attributes give the labels All, rGPS and GPS.
 */
using System.ComponentModel.DataAnnotations;

namespace BrivoVik.WinFormsControls.GpsData;

public enum eGpsSpeedSourceMode
{
    [Display(Name = "All")]
    All,
    [Display(Name = "rGPS")]
    Rgps,
    [Display(Name = "GPS")]
    Gps
}
