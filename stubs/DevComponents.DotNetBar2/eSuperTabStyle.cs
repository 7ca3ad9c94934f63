// Stand-in for DevComponents.DotNetBar.eSuperTabStyle (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eSuperTabStyle
    {
        Office2007,
        Office2010BackstageBlue,
        Office2010Dock
    }
}
