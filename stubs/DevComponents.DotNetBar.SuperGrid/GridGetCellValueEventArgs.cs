// Stand-in for DevComponents.DotNetBar.SuperGrid.GridGetCellValueEventArgs (DevComponents SuperGrid): asks for the value a
// cell shows; the handler may set Value.
using System;

namespace DevComponents.DotNetBar.SuperGrid
{
    public class GridGetCellValueEventArgs : EventArgs
    {
        public GridGetCellValueEventArgs(GridPanel gridPanel, GridCell gridCell, object value)
        {
            GridPanel = gridPanel;
            GridCell = gridCell;
            Value = value;
        }

        public GridPanel GridPanel { get; }
        public GridCell GridCell { get; }
        public object Value { get; set; }
    }
}
