// Stand-in for DevComponents.AdvTree.AdvTreeNodeCancelEventArgs (DevComponents AdvTree): a node event that can be cancelled.
namespace DevComponents.AdvTree
{
    public class AdvTreeNodeCancelEventArgs : AdvTreeNodeEventArgs
    {
        public AdvTreeNodeCancelEventArgs(eTreeAction action, Node node) : base(action, node)
        {
        }

        public bool Cancel { get; set; }
    }
}
