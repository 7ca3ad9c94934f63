/*
 * Three GPS display modes: Speed, DrivingLine and IndyCar.
 */
namespace BrivoVik.WinFormsControls.GpsData;

public enum eDisplayMode
{
    Speed,
    DrivingLine,
    IndyCar
}
