// Stand-in for DevComponents.AdvTree.AdvTreeCellEventArgs (DevComponents AdvTree): a cell event (a check box changed).
using System;

namespace DevComponents.AdvTree
{
    public class AdvTreeCellEventArgs : EventArgs
    {
        public AdvTreeCellEventArgs(eTreeAction action, Cell cell)
        {
            Action = action;
            Cell = cell;
        }

        public eTreeAction Action { get; }
        public Cell Cell { get; }
    }
}
