// Stand-in for DevComponents.AdvTree.eView (DevComponents AdvTree): how the tree lays out its nodes.
namespace DevComponents.AdvTree
{
    public enum eView
    {
        Tree,
        Tile,
    }
}
