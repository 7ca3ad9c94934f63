// Stand-in for DevComponents.DotNetBar.Controls.eAlertPosition (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar.Controls
{
    public enum eAlertPosition
    {
        Bottom,
        BottomLeft,
        BottomRight,
        TopLeft,
        TopRight
    }
}
