// Stand-in for DevComponents.AdvTree.TreeDragDropEventHandler (DevComponents AdvTree): the handler of the tree events that carry TreeDragDropEventArgs.
namespace DevComponents.AdvTree
{
    public delegate void TreeDragDropEventHandler(object sender, TreeDragDropEventArgs e);
}
