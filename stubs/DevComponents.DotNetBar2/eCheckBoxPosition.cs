// Stand-in for DevComponents.DotNetBar.eCheckBoxPosition (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eCheckBoxPosition
    {
        Left,
        Right
    }
}
