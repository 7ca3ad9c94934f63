// Stand-in for DevComponents.AdvTree.AdvTreeCellEventHandler (DevComponents AdvTree): the handler of the tree events that carry AdvTreeCellEventArgs.
namespace DevComponents.AdvTree
{
    public delegate void AdvTreeCellEventHandler(object sender, AdvTreeCellEventArgs e);
}
