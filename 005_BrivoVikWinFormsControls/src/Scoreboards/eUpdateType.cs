/*
 * Marks whether an update came from XML loading, an event, or elsewhere.
 */
namespace BrivoVik.WinFormsControls.Scoreboards;

public enum eUpdateType
{
    LoadFromXml,
    eventRaised,
    other
}
