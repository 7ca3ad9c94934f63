// Stand-in for DevComponents.DotNetBar.eColorSchemePart (DevComponents DotNetBar): the colour scheme entries that styles refer to.
namespace DevComponents.DotNetBar
{
    public enum eColorSchemePart
    {
        None = 0,
        BarBackground,
        BarBackground2,
        BarDockedBorder,
        ItemText,
        ItemDisabledBackground,
        ItemPressedBackground,
        ItemPressedBackground2,
        PanelBackground,
        PanelBackground2,
        PanelBorder,
        PanelText
    }
}
