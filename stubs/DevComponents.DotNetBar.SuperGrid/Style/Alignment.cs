// Stand-in for DevComponents.DotNetBar.SuperGrid.Style.Alignment (DevComponents SuperGrid): where a cell's content stands.
namespace DevComponents.DotNetBar.SuperGrid.Style
{
    public enum Alignment
    {
        NotSet,
        TopLeft,
        TopCenter,
        TopRight,
        MiddleLeft,
        MiddleCenter,
        MiddleRight,
        BottomLeft,
        BottomCenter,
        BottomRight,
    }
}
