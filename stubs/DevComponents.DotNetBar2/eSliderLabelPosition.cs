// Stand-in for DevComponents.DotNetBar.eSliderLabelPosition (DevComponents DotNetBar).
namespace DevComponents.DotNetBar
{
    public enum eSliderLabelPosition
    {
        Left,
        Right,
        Top,
        Bottom
    }
}
