// Stand-in for DevComponents.DotNetBar.eStyleBorderType (DevComponents DotNetBar): the border kinds the callers set.
namespace DevComponents.DotNetBar
{
    public enum eStyleBorderType
    {
        None,
        Solid
    }
}
