// Stand-in for DevComponents.DotNetBar.eButtonStyle (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eButtonStyle
    {
        Default,
        ImageAndText,
        TextOnlyAlways
    }
}
