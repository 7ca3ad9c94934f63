// Stand-in for DevComponents.DotNetBar.ColorEx (DevComponents DotNetBar): a colour given directly or by a colour scheme part.
using System.Drawing;

namespace DevComponents.DotNetBar
{
    public class ColorEx
    {
        public Color Color { get; set; } = Color.Empty;
        public eColorSchemePart ColorSchemePart { get; set; }
        public int Alpha { get; set; } = 255;

        /// <summary>The colour to paint with: the set colour, else the one of its scheme part.</summary>
        public Color GetColor() => !Color.IsEmpty ? Color : ColorScheme.Default.GetColor(ColorSchemePart);
    }
}
