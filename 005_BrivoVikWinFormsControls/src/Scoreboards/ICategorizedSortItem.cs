/*
 * Item carrying a settable integer category used when sorting.
 */
namespace BrivoVik.WinFormsControls.Scoreboards;

public interface ICategorizedSortItem
{
    int SortCategory { get; set; }
}
