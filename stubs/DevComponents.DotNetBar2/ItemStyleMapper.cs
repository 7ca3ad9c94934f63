// Stand-in for DevComponents.DotNetBar.ItemStyleMapper (DevComponents DotNetBar): the style of a PanelEx (colours, border,
// gradient); the panel reads it when it paints.
using System.Drawing;

namespace DevComponents.DotNetBar
{
    public class ItemStyleMapper
    {
        public ColorEx BackColor1 { get; } = new ColorEx();
        public ColorEx BackColor2 { get; } = new ColorEx();
        public ColorEx ForeColor { get; } = new ColorEx();
        public ColorEx BorderColor { get; } = new ColorEx();
        public eBorderType Border { get; set; }
        public int BorderWidth { get; set; } = 1;
        public int GradientAngle { get; set; }
        public StringAlignment Alignment { get; set; }
        public StringAlignment LineAlignment { get; set; }
        public Font Font { get; set; }
        public eCornerType CornerType { get; set; }
    }
}
