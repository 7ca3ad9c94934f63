// Stand-in for DevComponents.DotNetBar.SuperGrid.StretchBehavior (DevComponents SuperGrid): how a cell editor fills its cell.
namespace DevComponents.DotNetBar.SuperGrid
{
    public enum StretchBehavior
    {
        None,
        Both,
        ColumnOnly,
        RowOnly,
    }
}
