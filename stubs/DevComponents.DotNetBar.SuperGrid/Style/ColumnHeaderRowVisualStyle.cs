// Stand-in for DevComponents.DotNetBar.SuperGrid.Style.ColumnHeaderRowVisualStyle (DevComponents SuperGrid): the look of
// the column header row, with the background of the space right of the last column.
namespace DevComponents.DotNetBar.SuperGrid.Style
{
    public class ColumnHeaderRowVisualStyle : CellVisualStyle
    {
        public Background WhiteSpaceBackground { get; set; }
    }
}
