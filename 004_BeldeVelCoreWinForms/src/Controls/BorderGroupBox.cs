using System.Drawing;
using System.Windows.Forms;

namespace BeldeVel.Core.WinForms.Controls
{
    /// <summary>
    /// A group box whose frame is drawn in BorderColour (Transparent draws no frame).
    /// </summary>
    public class BorderGroupBox : GroupBox
    {
        private Color myBorderColour = Color.Black;

        public Color BorderColour
        {
            get { return myBorderColour; }
            set
            {
                myBorderColour = value;
                Invalidate();
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Size textSize = TextRenderer.MeasureText(Text, Font);
            // The frame runs through the middle of the caption line and leaves a gap for the caption.
            int top = textSize.Height / 2;
            Rectangle frame = new Rectangle(0, top, Width - 1, Height - top - 1);
            e.Graphics.Clear(BackColor);
            if (myBorderColour.A != 0)
            {
                using (Pen pen = new Pen(myBorderColour))
                {
                    e.Graphics.DrawLine(pen, frame.Left, frame.Top, frame.Left + 6, frame.Top);
                    e.Graphics.DrawLine(pen, frame.Left + 8 + textSize.Width, frame.Top, frame.Right, frame.Top);
                    e.Graphics.DrawLine(pen, frame.Right, frame.Top, frame.Right, frame.Bottom);
                    e.Graphics.DrawLine(pen, frame.Right, frame.Bottom, frame.Left, frame.Bottom);
                    e.Graphics.DrawLine(pen, frame.Left, frame.Bottom, frame.Left, frame.Top);
                }
            }
            TextRenderer.DrawText(e.Graphics, Text, Font, new Point(7, 0), ForeColor);
        }
    }
}
