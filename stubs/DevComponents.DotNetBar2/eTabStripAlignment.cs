// Stand-in for DevComponents.DotNetBar.eTabStripAlignment (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eTabStripAlignment
    {
        Top,
        Bottom,
        Left,
        Right
    }
}
