// Stand-in for DevComponents.DotNetBar.eTabLayoutType (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eTabLayoutType
    {
        FitContainer = 1
    }
}
