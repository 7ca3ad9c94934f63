// Stand-in for DevComponents.DotNetBar.eCheckBoxStyle (DevComponents DotNetBar).
namespace DevComponents.DotNetBar
{
    public enum eCheckBoxStyle
    {
        CheckBox,
        RadioButton
    }
}
