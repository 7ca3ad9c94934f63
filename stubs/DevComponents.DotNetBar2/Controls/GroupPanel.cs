// Stand-in for DevComponents.DotNetBar.Controls.GroupPanel (DevComponents DotNetBar): a panel with a title (its Text) above
// the controls it holds, drawn from its ElementStyle.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class GroupPanel : Panel
    {
        private const int TitleHeight = 18;

        public GroupPanel()
        {
            SetStyle(ControlStyles.ResizeRedraw | ControlStyles.OptimizedDoubleBuffer, true);
            Padding = new System.Windows.Forms.Padding(2, TitleHeight + 2, 2, 2);
        }

        /// <summary>
        /// StyleMouseOver, StyleMouseDown, CanvasColor and DisabledBackColor are never read here,
        /// so the panel does not change its look on hover, press or disable as DotNetBar's does.
        /// </summary>
        public ElementStyle Style { get; } = new ElementStyle();
        public ElementStyle StyleMouseOver { get; } = new ElementStyle();
        public ElementStyle StyleMouseDown { get; } = new ElementStyle();
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
        public Color CanvasColor { get; set; }
        public Color DisabledBackColor { get; set; } = Color.Empty;

        public override string Text
        {
            get => base.Text;
            set { base.Text = value; Invalidate(); }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var r = new Rectangle(0, TitleHeight / 2, Width - 1, Height - TitleHeight / 2 - 1);
            Color border = Style.BorderColor.IsEmpty ? ColorScheme.Default.GetColor(eColorSchemePart.PanelBorder) : Style.BorderColor;
            using (var p = new Pen(border)) e.Graphics.DrawRectangle(p, r);
            if (!string.IsNullOrEmpty(Text))
            {
                Color text = Style.GetTextColor();
                Font f = Style.Font ?? Font;
                Size sz = TextRenderer.MeasureText(Text, f);
                var tr = new Rectangle(8, 0, sz.Width, TitleHeight);
                using (var b = new SolidBrush(BackColor)) e.Graphics.FillRectangle(b, tr);
                TextRenderer.DrawText(e.Graphics, Text, f, tr, text.IsEmpty ? ForeColor : text, TextFormatFlags.VerticalCenter);
            }
        }
    }
}
