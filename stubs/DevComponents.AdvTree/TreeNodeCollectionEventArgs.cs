// Stand-in for DevComponents.AdvTree.TreeNodeCollectionEventArgs (DevComponents AdvTree): a node put into or taken out of a collection.
using System;

namespace DevComponents.AdvTree
{
    public class TreeNodeCollectionEventArgs : EventArgs
    {
        public TreeNodeCollectionEventArgs(eTreeAction action, Node node, Node parentNode)
        {
            Action = action;
            Node = node;
            ParentNode = parentNode;
        }

        public eTreeAction Action { get; }
        public Node Node { get; }
        public Node ParentNode { get; }
    }
}
