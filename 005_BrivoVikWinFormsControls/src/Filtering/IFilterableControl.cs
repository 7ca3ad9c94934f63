/*
 * Contract for a named control holding a read-only FilterObject, reapplied through RefreshFilter.
 */
namespace BrivoVik.WinFormsControls.Filtering;

public interface IFilterableControl
{
    string Name { get; set; }
    FilterObject FilterObject { get; }

    void RefreshFilter();
}
