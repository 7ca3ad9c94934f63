// Stand-in for DevComponents.AdvTree.eNodeExpandVisibility (DevComponents AdvTree): when a node shows its expand button.
namespace DevComponents.AdvTree
{
    public enum eNodeExpandVisibility
    {
        Auto,
        Visible,
        Hidden,
    }
}
