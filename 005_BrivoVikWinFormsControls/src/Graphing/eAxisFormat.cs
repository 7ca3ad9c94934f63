/*
 * Axis values are formatted either as plain numbers or as time.
 */
namespace BrivoVik.WinFormsControls.Graphing;

public enum eAxisFormat
{
    Normal,
    Time
}
