// Stand-in for DevComponents.DotNetBar.eCornerType (DevComponents DotNetBar): the corner shapes the callers set.
namespace DevComponents.DotNetBar
{
    public enum eCornerType
    {
        Square,
        Rounded
    }
}
