// Stand-in for DevComponents.AdvTree.eExpandButtonType (DevComponents AdvTree): the look of the expand buttons.
namespace DevComponents.AdvTree
{
    public enum eExpandButtonType
    {
        Rectangle,
        Ellipse,
        Image,
        Triangle,
    }
}
