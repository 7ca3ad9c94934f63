// Stand-in for DevComponents.AdvTree.eMultiSelectRule (DevComponents AdvTree): which nodes may be selected together.
namespace DevComponents.AdvTree
{
    public enum eMultiSelectRule
    {
        SameParent,
        AnyNode
    }
}
