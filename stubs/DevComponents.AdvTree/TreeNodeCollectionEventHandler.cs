// Stand-in for DevComponents.AdvTree.TreeNodeCollectionEventHandler (DevComponents AdvTree): the handler of the tree events that carry TreeNodeCollectionEventArgs.
namespace DevComponents.AdvTree
{
    public delegate void TreeNodeCollectionEventHandler(object sender, TreeNodeCollectionEventArgs e);
}
