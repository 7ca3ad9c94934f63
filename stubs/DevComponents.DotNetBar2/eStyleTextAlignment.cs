// Stand-in for DevComponents.DotNetBar.eStyleTextAlignment (DevComponents DotNetBar): text alignment of an ElementStyle.
namespace DevComponents.DotNetBar
{
    public enum eStyleTextAlignment
    {
        Near,
        Center,
        Far
    }
}
