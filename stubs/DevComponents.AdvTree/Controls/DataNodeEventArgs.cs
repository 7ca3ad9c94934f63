// Stand-in for DevComponents.DotNetBar.Controls.DataNodeEventArgs (DevComponents AdvTree): raised for each node that a
// data-bound AdvTree creates for an item of its DataSource.
using System;
using DevComponents.AdvTree;

namespace DevComponents.DotNetBar.Controls
{
    public class DataNodeEventArgs : EventArgs
    {
        public DataNodeEventArgs(Node node, object dataItem)
        {
            Node = node;
            DataItem = dataItem;
        }

        public Node Node { get; }
        public object DataItem { get; }
    }
}
