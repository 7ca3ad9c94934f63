/*
 * Identifiers an item exposes for filtering: car, category and class-leader flag.
 */
namespace BrivoVik.WinFormsControls.Filtering;

public interface IFilterableItem
{
    string CarID { get; }
    string CategoryID { get; }
    bool IsClassLeader { get; }
}
