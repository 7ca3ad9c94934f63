/*
 * Session overview x-axis measured in time or distance.
 */
namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems;

public enum eXAxisMode
{
    Time,
    Distance
}
