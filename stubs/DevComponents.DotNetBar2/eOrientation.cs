// Stand-in for DevComponents.DotNetBar.eOrientation (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eOrientation
    {
        Horizontal,
        Vertical
    }
}
