// Stand-in for DevComponents.AdvTree.eNodeConnectorType (DevComponents AdvTree): the kind of line that joins nodes.
namespace DevComponents.AdvTree
{
    public enum eNodeConnectorType
    {
        Curve,
        Line,
    }
}
