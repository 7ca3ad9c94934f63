// Stand-in for DevComponents.DotNetBar.ColorPickerButton (DevComponents DotNetBar): a button that opens the colour dialog; the
// chosen colour becomes SelectedColor (SelectedColorChanged) and is painted into SelectedColorImageRectangle of its image.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ColorPickerButton : ButtonX
    {
        private Color _selected = Color.Empty;

        public event EventHandler SelectedColorChanged;

        public Rectangle SelectedColorImageRectangle { get; set; }

        public Color SelectedColor
        {
            get => _selected;
            set
            {
                if (_selected == value) return;
                _selected = value;
                Invalidate();
                SelectedColorChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            // A click opens the standard Windows colour dialog straight away, unlike DotNetBar's
            // button, which drops down its own colour palette.
            using (var d = new ColorDialog { Color = _selected.IsEmpty ? Color.Black : _selected, FullOpen = true })
                if (d.ShowDialog(FindForm()) == DialogResult.OK) SelectedColor = d.Color;
        }

        protected override void OnPaint(PaintEventArgs pevent)
        {
            base.OnPaint(pevent);
            if (_selected.IsEmpty) return;
            Rectangle r = SelectedColorImageRectangle;
            if (Image != null && !r.IsEmpty)
            {
                Rectangle img = new Rectangle(new Point((Width - Image.Width) / 2, (Height - Image.Height) / 2), Image.Size);
                r.Offset(img.Location);
            }
            else r = new Rectangle(4, Height - 7, Width - 8, 4);
            using (var b = new SolidBrush(_selected)) pevent.Graphics.FillRectangle(b, r);
        }
    }
}
