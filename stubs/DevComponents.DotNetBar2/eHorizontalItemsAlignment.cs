// Stand-in for DevComponents.DotNetBar.eHorizontalItemsAlignment (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eHorizontalItemsAlignment
    {
        Left,
        Center,
        Right
    }
}
