// Stand-in for DevComponents.AdvTree.TreeDragFeedbackEventArgs (DevComponents AdvTree): asked while a node is dragged over
// the tree; a handler may refuse the drop (AllowDrop), or change the parent and insert position it lands at.
using System;
using System.Windows.Forms;

namespace DevComponents.AdvTree
{
    public class TreeDragFeedbackEventArgs : EventArgs
    {
        public TreeDragFeedbackEventArgs(Node dragNode, Node parentNode, int insertPosition, DragDropEffects effect)
        {
            DragNode = dragNode;
            ParentNode = parentNode;
            InsertPosition = insertPosition;
            Effect = effect;
        }

        public Node DragNode { get; }
        public Node ParentNode { get; set; }
        public int InsertPosition { get; set; }
        public bool AllowDrop { get; set; } = true;
        public DragDropEffects Effect { get; set; }
    }
}
