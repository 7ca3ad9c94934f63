// Stand-in for DevComponents.DotNetBar.Rendering.Office2007ButtonItemStateColorTable (DevComponents DotNetBar): the
// colours of one state of a button-like item; ComboBoxEx hands out the focused item's (its Background) to owner drawing.
using System.Drawing;

namespace DevComponents.DotNetBar.Rendering
{
    public class Office2007ButtonItemStateColorTable
    {
        public LinearGradientColorTable Background { get; set; } = new LinearGradientColorTable(SystemColors.Highlight, SystemColors.Highlight);
    }
}
