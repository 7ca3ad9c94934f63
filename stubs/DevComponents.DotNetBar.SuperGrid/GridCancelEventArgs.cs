// Stand-in for DevComponents.DotNetBar.SuperGrid.GridCancelEventArgs (DevComponents SuperGrid): a panel action a handler may cancel.
using System.ComponentModel;

namespace DevComponents.DotNetBar.SuperGrid
{
    public class GridCancelEventArgs : CancelEventArgs
    {
        public GridCancelEventArgs(GridPanel gridPanel)
        {
            GridPanel = gridPanel;
        }

        public GridPanel GridPanel { get; }
    }
}
