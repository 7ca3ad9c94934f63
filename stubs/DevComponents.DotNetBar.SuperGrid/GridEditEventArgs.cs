// Stand-in for DevComponents.DotNetBar.SuperGrid.GridEditEventArgs (DevComponents SuperGrid): a cell whose value was edited
// (or whose button was pressed).
using System;

namespace DevComponents.DotNetBar.SuperGrid
{
    public class GridEditEventArgs : EventArgs
    {
        public GridEditEventArgs(GridPanel gridPanel, GridCell gridCell, IGridCellEditControl editControl)
        {
            GridPanel = gridPanel;
            GridCell = gridCell;
            EditControl = editControl;
        }

        public GridPanel GridPanel { get; }
        public GridCell GridCell { get; }
        public IGridCellEditControl EditControl { get; }
    }
}
