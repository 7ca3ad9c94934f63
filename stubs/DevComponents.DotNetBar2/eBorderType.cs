// Stand-in for DevComponents.DotNetBar.eBorderType (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eBorderType
    {
        None,
        SingleLine
    }
}
