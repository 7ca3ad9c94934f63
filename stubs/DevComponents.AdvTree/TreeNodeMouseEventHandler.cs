// Stand-in for DevComponents.AdvTree.TreeNodeMouseEventHandler (DevComponents AdvTree): the handler of the tree events that carry TreeNodeMouseEventArgs.
namespace DevComponents.AdvTree
{
    public delegate void TreeNodeMouseEventHandler(object sender, TreeNodeMouseEventArgs e);
}
