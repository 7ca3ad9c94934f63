// Stand-in for DevComponents.AdvTree.AdvTreeNodeEventArgs (DevComponents AdvTree): a node event (expand, collapse, select).
using System;

namespace DevComponents.AdvTree
{
    public class AdvTreeNodeEventArgs : EventArgs
    {
        public AdvTreeNodeEventArgs(eTreeAction action, Node node)
        {
            Action = action;
            Node = node;
        }

        public eTreeAction Action { get; }
        public Node Node { get; }
    }
}
