// Stand-in for DevComponents.DotNetBar.Layout.LayoutSpacerItem (DevComponents DotNetBar Layout): empty space in a layout.
using System.Drawing;

namespace DevComponents.DotNetBar.Layout
{
    public class LayoutSpacerItem : LayoutItemBase
    {
        internal override void Arrange(Rectangle bounds, Graphics g, Font font) { }
    }
}
