// Stand-in for DevComponents.AdvTree.AdvTreeCellBeforeCheckEventArgs (DevComponents AdvTree): raised before a cell's check state changes.
using System.Windows.Forms;

namespace DevComponents.AdvTree
{
    public class AdvTreeCellBeforeCheckEventArgs : AdvTreeCellEventArgs
    {
        public AdvTreeCellBeforeCheckEventArgs(Cell cell, eTreeAction action, CheckState newCheckState) : base(action, cell)
        {
            NewCheckState = newCheckState;
        }

        public CheckState NewCheckState { get; }
        public bool Cancel { get; set; }
    }
}
