// Stand-in for DevComponents.AdvTree.CellEditEventArgs (DevComponents AdvTree): the end of an in-place edit of a cell.
// NewText is the edited text; a handler may change it, or set Cancel to keep the old text.
using System;

namespace DevComponents.AdvTree
{
    public class CellEditEventArgs : EventArgs
    {
        public CellEditEventArgs(Cell cell, eTreeAction action, string newText)
        {
            Cell = cell;
            Action = action;
            NewText = newText;
        }

        public Cell Cell { get; }
        public eTreeAction Action { get; }
        public string NewText { get; set; }
        public bool Cancel { get; set; }
    }
}
