// Stand-in for DevComponents.DotNetBar.Layout.eLayoutPosition (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar.Layout
{
    public enum eLayoutPosition
    {
        Left,
        Top
    }
}
