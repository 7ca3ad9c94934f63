// Stand-in for DevComponents.DotNetBar.Layout.eLayoutSizeType (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar.Layout
{
    public enum eLayoutSizeType
    {
        Absolute,
        Percent
    }
}
