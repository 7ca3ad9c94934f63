// Stand-in for DevComponents.DotNetBar.Controls.eDesktopAlertColor (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar.Controls
{
    public enum eDesktopAlertColor
    {
        Default,
        AccentBlue,
        AccentRed,
        Gray,
        Green,
        Red,
        RoyalBlue,
        White,
        Yellow
    }
}
