/*
 * Container that hands out its sector data as a SectorList2.
 */
namespace BrivoVik.WinFormsControls.Scoreboards;

public interface ISectorListDataContainer
{
    SectorList2 GetSectorList();
}
