// Stand-in for DevComponents.DotNetBar.SuperGrid.Style.CellVisualStyle (DevComponents SuperGrid): the look of a cell
// (and, in the stand-in, of the other grid parts): background, text colour, font and alignment. Unset values stay Empty.
using System.Drawing;

namespace DevComponents.DotNetBar.SuperGrid.Style
{
    public class CellVisualStyle
    {
        public Background Background { get; set; }
        public Color TextColor { get; set; } = Color.Empty;
        public Font Font { get; set; }
        public Alignment Alignment { get; set; } = Alignment.NotSet;
    }
}
