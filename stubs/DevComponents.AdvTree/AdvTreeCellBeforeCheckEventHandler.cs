// Stand-in for DevComponents.AdvTree.AdvTreeCellBeforeCheckEventHandler (DevComponents AdvTree): the handler of the tree events that carry AdvTreeCellBeforeCheckEventArgs.
namespace DevComponents.AdvTree
{
    public delegate void AdvTreeCellBeforeCheckEventHandler(object sender, AdvTreeCellBeforeCheckEventArgs e);
}
