// Stand-in for DevComponents.DotNetBar.eStyle (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eStyle
    {
        Office2007Blue,
        Metro
    }
}
