// Stand-in for DevComponents.DotNetBar.eLayoutType (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eLayoutType
    {
        Toolbar,
        DockContainer
    }
}
