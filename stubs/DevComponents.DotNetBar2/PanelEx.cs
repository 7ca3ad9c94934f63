// Stand-in for DevComponents.DotNetBar.PanelEx (DevComponents DotNetBar): a System.Windows.Forms.Panel painted from its Style
// (back colour, border) and showing its Text.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class PanelEx : Panel
    {
        public PanelEx()
        {
            SetStyle(ControlStyles.ResizeRedraw | ControlStyles.OptimizedDoubleBuffer, true);
        }

        public ItemStyleMapper Style { get; } = new ItemStyleMapper();
        /// <summary>
        /// Kept but never painted in this stub; DotNetBar's PanelEx switches to StyleMouseOver and
        /// StyleMouseDown while the pointer is over or pressing the panel.
        /// </summary>
        public ItemStyleMapper StyleMouseOver { get; } = new ItemStyleMapper();
        public ItemStyleMapper StyleMouseDown { get; } = new ItemStyleMapper();
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
        public Color CanvasColor { get; set; }
        public Color DisabledBackColor { get; set; } = Color.Empty;

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            base.OnPaintBackground(e);
            Color back = Style.BackColor1.GetColor();
            if (!back.IsEmpty && back.A > 0)
                using (var b = new SolidBrush(back)) e.Graphics.FillRectangle(b, ClientRectangle);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (!string.IsNullOrEmpty(Text))
            {
                Color fore = Style.ForeColor.GetColor();
                TextRenderer.DrawText(e.Graphics, Text, Style.Font ?? Font, ClientRectangle, fore.IsEmpty ? ForeColor : fore,
                    TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.WordBreak);
            }
            if (Style.Border != eBorderType.None)
            {
                Color border = Style.BorderColor.GetColor();
                ControlPaint.DrawBorder(e.Graphics, ClientRectangle, border.IsEmpty ? SystemColors.ControlDark : border, ButtonBorderStyle.Solid);
            }
        }
    }
}
