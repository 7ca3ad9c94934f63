// Stand-in for DevComponents.DotNetBar.Layout.LayoutItemBase (DevComponents DotNetBar Layout): one entry of a LayoutControl's
// layout, with its width/height (absolute pixels or percent of the row) and its minimum size.
using System.ComponentModel;
using System.Drawing;

namespace DevComponents.DotNetBar.Layout
{
    [ToolboxItem(false), DesignTimeVisible(false)]
    public abstract class LayoutItemBase : Component
    {
        public string Name { get; set; } = "";
        public string Text { get; set; } = "";
        public int Width { get; set; } = 100;
        public int Height { get; set; } = 24;
        public eLayoutSizeType WidthType { get; set; }
        public Size MinSize { get; set; }
        public bool Visible { get; set; } = true;
        public eLayoutPosition TextPosition { get; set; }
        public System.Windows.Forms.Padding TextPadding { get; set; }
        public System.Windows.Forms.Padding Padding { get; set; } = new System.Windows.Forms.Padding(4);
        public object Tag { get; set; }

        /// <summary>Places the item (and what it shows) in the given rectangle.</summary>
        internal abstract void Arrange(Rectangle bounds, Graphics g, Font font);
    }
}
