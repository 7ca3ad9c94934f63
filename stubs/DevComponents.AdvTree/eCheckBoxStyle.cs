// Stand-in for DevComponents.AdvTree.eCheckBoxStyle (DevComponents AdvTree): the kind of check box a cell shows.
namespace DevComponents.AdvTree
{
    public enum eCheckBoxStyle
    {
        CheckBox,
        RadioButton,
    }
}
