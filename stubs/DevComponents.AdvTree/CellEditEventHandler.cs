// Stand-in for DevComponents.AdvTree.CellEditEventHandler (DevComponents AdvTree): the handler of the tree events that carry CellEditEventArgs.
namespace DevComponents.AdvTree
{
    public delegate void CellEditEventHandler(object sender, CellEditEventArgs e);
}
