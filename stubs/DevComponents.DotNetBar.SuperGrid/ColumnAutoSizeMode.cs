// Stand-in for DevComponents.DotNetBar.SuperGrid.ColumnAutoSizeMode (DevComponents SuperGrid): how the columns of a panel are sized.
namespace DevComponents.DotNetBar.SuperGrid
{
    public enum ColumnAutoSizeMode
    {
        NotSet,
        None,
        AllCells,
        DisplayedCells,
        ColumnHeader,
        Fill,
    }
}
