// Stand-in for DevComponents.DotNetBar.SuperGrid.Style.Background (DevComponents SuperGrid): a style's background colour.
using System.Drawing;

namespace DevComponents.DotNetBar.SuperGrid.Style
{
    public class Background
    {
        public Background()
        {
        }

        public Background(Color color)
        {
            Color1 = color;
        }

        public Background(Color color1, Color color2)
        {
            Color1 = color1;
            Color2 = color2;
        }

        public Color Color1 { get; set; } = Color.Empty;
        public Color Color2 { get; set; } = Color.Empty;
    }
}
