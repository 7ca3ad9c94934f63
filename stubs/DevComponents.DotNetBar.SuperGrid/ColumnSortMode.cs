// Stand-in for DevComponents.DotNetBar.SuperGrid.ColumnSortMode (DevComponents SuperGrid): whether clicking a column header sorts the rows (None and NotSortable: no).
namespace DevComponents.DotNetBar.SuperGrid
{
    public enum ColumnSortMode
    {
        Single,
        Multiple,
        None,
        NotSortable,
    }
}
