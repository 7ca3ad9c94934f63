// Stand-in for DevComponents.DotNetBar.SuperGrid.Style.DefaultVisualStyles (DevComponents SuperGrid): the styles a grid
// control gives its parts unless a column or cell sets its own. SuperGridControl applies them when it is refreshed.
namespace DevComponents.DotNetBar.SuperGrid.Style
{
    public class DefaultVisualStyles
    {
        public CellVisualStyle GridPanelStyle { get; set; } = new CellVisualStyle();
        public VisualStyles<CellVisualStyle> CellStyles { get; } = new VisualStyles<CellVisualStyle>();
        public VisualStyles<CellVisualStyle> FilterColumnHeaderStyles { get; } = new VisualStyles<CellVisualStyle>();
        public VisualStyles<CellVisualStyle> HeaderStyles { get; } = new VisualStyles<CellVisualStyle>();
        public VisualStyles<CellVisualStyle> TitleStyles { get; } = new VisualStyles<CellVisualStyle>();
        public VisualStyles<ColumnHeaderRowVisualStyle> ColumnHeaderRowStyles { get; } = new VisualStyles<ColumnHeaderRowVisualStyle>();
        public VisualStyles<CellVisualStyle> RowStyles { get; } = new VisualStyles<CellVisualStyle>();
        public VisualStyles<CellVisualStyle> ColumnHeaderStyles { get; } = new VisualStyles<CellVisualStyle>();
    }
}
