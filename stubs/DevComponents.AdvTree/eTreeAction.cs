// Stand-in for DevComponents.AdvTree.eTreeAction (DevComponents AdvTree): what caused a tree event.
namespace DevComponents.AdvTree
{
    public enum eTreeAction
    {
        Code,
        Mouse,
        Keyboard,
        Expand,
        Collapse,
    }
}
