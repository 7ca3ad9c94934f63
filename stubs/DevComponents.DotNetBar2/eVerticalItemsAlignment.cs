// Stand-in for DevComponents.DotNetBar.eVerticalItemsAlignment (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eVerticalItemsAlignment
    {
        Top,
        Middle,
        Bottom,
        Stretch
    }
}
