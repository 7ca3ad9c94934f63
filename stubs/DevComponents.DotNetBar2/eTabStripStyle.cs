// Stand-in for DevComponents.DotNetBar.eTabStripStyle (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eTabStripStyle
    {
        Office2007Document = 11
    }
}
