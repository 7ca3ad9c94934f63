// Stand-in for DevComponents.DotNetBar.eScrollBarAppearance (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eScrollBarAppearance
    {
        Default,
        ApplicationScroll
    }
}
