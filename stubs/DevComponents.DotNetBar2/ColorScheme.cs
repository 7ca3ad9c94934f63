// Stand-in for DevComponents.DotNetBar.ColorScheme (DevComponents DotNetBar): gives the colour behind each eColorSchemePart.
using System.Drawing;

namespace DevComponents.DotNetBar
{
    public class ColorScheme
    {
        public static ColorScheme Default { get; } = new ColorScheme();

        public Color GetColor(eColorSchemePart part)
        {
            switch (part)
            {
                case eColorSchemePart.BarBackground:
                case eColorSchemePart.PanelBackground:
                    return SystemColors.Control;
                case eColorSchemePart.BarBackground2:
                case eColorSchemePart.PanelBackground2:
                    return SystemColors.ControlLight;
                case eColorSchemePart.BarDockedBorder:
                case eColorSchemePart.PanelBorder:
                    return SystemColors.ControlDark;
                case eColorSchemePart.ItemText:
                case eColorSchemePart.PanelText:
                    return SystemColors.ControlText;
                case eColorSchemePart.ItemDisabledBackground:
                    return SystemColors.Control;
                case eColorSchemePart.ItemPressedBackground:
                case eColorSchemePart.ItemPressedBackground2:
                    return SystemColors.ControlDark;
                // Parts not listed here give Color.Empty in this stub, whereas DotNetBar's scheme
                // gives each part a colour.
                default:
                    return Color.Empty;
            }
        }
    }
}
