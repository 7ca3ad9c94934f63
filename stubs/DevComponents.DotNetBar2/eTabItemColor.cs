// Stand-in for DevComponents.DotNetBar.eTabItemColor (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eTabItemColor
    {
        Default,
        Blue
    }
}
