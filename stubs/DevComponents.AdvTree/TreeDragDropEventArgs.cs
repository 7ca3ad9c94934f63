// Stand-in for DevComponents.AdvTree.TreeDragDropEventArgs (DevComponents AdvTree): a drop of dragged nodes onto a new parent.
// Setting Cancel in BeforeNodeDrop stops the tree from moving the nodes itself.
using System.ComponentModel;

namespace DevComponents.AdvTree
{
    public class TreeDragDropEventArgs : CancelEventArgs
    {
        public TreeDragDropEventArgs(eTreeAction action, Node[] nodes, Node oldParentNode, Node newParentNode, bool isCopy, int insertPosition)
        {
            Action = action;
            Nodes = nodes;
            Node = nodes.Length > 0 ? nodes[0] : null;
            OldParentNode = oldParentNode;
            NewParentNode = newParentNode;
            IsCopy = isCopy;
            InsertPosition = insertPosition;
        }

        public eTreeAction Action { get; }
        /// <summary>The first dragged node.</summary>
        public Node Node { get; }
        /// <summary>All dragged nodes.</summary>
        public Node[] Nodes { get; }
        public Node OldParentNode { get; }
        public Node NewParentNode { get; set; }
        public bool IsCopy { get; set; }
        public int InsertPosition { get; set; }
    }
}
