// Stand-in for DevComponents.AdvTree.AdvTreeNodeEventHandler (DevComponents AdvTree): the handler of the tree events that carry AdvTreeNodeEventArgs.
namespace DevComponents.AdvTree
{
    public delegate void AdvTreeNodeEventHandler(object sender, AdvTreeNodeEventArgs e);
}
