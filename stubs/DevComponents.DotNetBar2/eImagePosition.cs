// Stand-in for DevComponents.DotNetBar.eImagePosition (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eImagePosition
    {
        Left,
        Right,
        Top,
        Bottom
    }
}
