/*
 * Graph data selections: live, best, all saved or from database.
 */
namespace BrivoVik.WinFormsControls.GpsData;

public enum eGraphDataSelectionType
{
    Live,
    Best,
    AllSave,
    FromDatabase
}
