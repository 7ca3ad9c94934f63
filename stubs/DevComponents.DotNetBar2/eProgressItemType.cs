// Stand-in for DevComponents.DotNetBar.eProgressItemType (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eProgressItemType
    {
        Standard,
        Marquee
    }
}
