// Stand-in for DevComponents.AdvTree.AdvTreeNodeCancelEventHandler (DevComponents AdvTree): the handler of the tree events that carry AdvTreeNodeCancelEventArgs.
namespace DevComponents.AdvTree
{
    public delegate void AdvTreeNodeCancelEventHandler(object sender, AdvTreeNodeCancelEventArgs e);
}
