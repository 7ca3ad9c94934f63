// Stand-in for DevComponents.DotNetBar.Layout.LayoutControlItem (DevComponents DotNetBar Layout): a labelled place for one
// control; its Text is shown left of (or above) the control.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Layout
{
    public class LayoutControlItem : LayoutItemBase
    {
        private Label _label;

        public Control Control { get; set; }

        internal Label GetLabel()
        {
            if (_label == null) _label = new Label { AutoSize = false, TextAlign = ContentAlignment.MiddleLeft };
            _label.Text = Text;
            _label.Visible = !string.IsNullOrEmpty(Text);
            return _label;
        }

        internal override void Arrange(Rectangle bounds, Graphics g, Font font)
        {
            // Insets by a fixed 2 pixels; the item's Padding and TextPadding are never read here,
            // whereas DotNetBar's layout item spaces its label and control by them.
            Rectangle r = Rectangle.Inflate(bounds, -2, -2);
            Label l = _label;
            if (l != null && l.Visible)
            {
                int tw = TextRenderer.MeasureText(g, Text, font).Width + 6;
                if (TextPosition == eLayoutPosition.Top)
                {
                    l.Bounds = new Rectangle(r.X, r.Y, r.Width, font.Height + 4);
                    r = new Rectangle(r.X, r.Y + l.Height, r.Width, r.Height - l.Height);
                }
                else
                {
                    l.Bounds = new Rectangle(r.X, r.Y, tw, r.Height);
                    r = new Rectangle(r.X + tw, r.Y, r.Width - tw, r.Height);
                }
            }
            if (Control != null)
            {
                Control.Dock = DockStyle.None;
                Control.Bounds = new Rectangle(r.X, r.Y, System.Math.Max(r.Width, 0), Control is TextBoxBase || Control is ComboBox ? Control.Height : System.Math.Max(r.Height, 0));
            }
        }
    }
}
