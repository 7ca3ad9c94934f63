// Stand-in for DevComponents.AdvTree.SerializeNodeEventHandler (DevComponents AdvTree): the handler of the tree events that carry SerializeNodeEventArgs.
namespace DevComponents.AdvTree
{
    public delegate void SerializeNodeEventHandler(object sender, SerializeNodeEventArgs e);
}
