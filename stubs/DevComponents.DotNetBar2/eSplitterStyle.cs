// Stand-in for DevComponents.DotNetBar.eSplitterStyle (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eSplitterStyle
    {
        Office2007
    }
}
