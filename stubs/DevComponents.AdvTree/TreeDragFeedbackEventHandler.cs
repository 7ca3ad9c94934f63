// Stand-in for DevComponents.AdvTree.TreeDragFeedbackEventHandler (DevComponents AdvTree): the handler of the tree events that carry TreeDragFeedbackEventArgs.
namespace DevComponents.AdvTree
{
    public delegate void TreeDragFeedbackEventHandler(object sender, TreeDragFeedbackEventArgs e);
}
