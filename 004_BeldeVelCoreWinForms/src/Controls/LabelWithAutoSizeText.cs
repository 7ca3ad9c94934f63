using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Text;
using System.Windows.Forms;

namespace BeldeVel.Core.WinForms.Controls
{
    /// <summary>
    /// A label that scales its font so that its text fills the label without running over it. With
    /// a ReferenceText, the size is worked out for that text instead, so labels showing changing
    /// values keep one steady size.
    /// </summary>
    public class LabelWithAutoSizeText : Label
    {
        private const float MEASURE_FONT_SIZE = 100f;
        private const float MINIMUM_FONT_SIZE = 1f;

        private readonly bool myAntiAliased = true;
        private string myReferenceText = "";
        private Font myScaledFont;
        private bool myScaling;

        public LabelWithAutoSizeText()
        {
        }

        public LabelWithAutoSizeText(IContainer container) : this()
        {
            container?.Add(this);
        }

        public LabelWithAutoSizeText(IContainer container, bool anAntiAliased) : this(container)
        {
            myAntiAliased = anAntiAliased;
        }

        /// <summary>
        /// The text the font size is worked out for; empty means the shown text.
        /// </summary>
        [DefaultValue("")]
        public string ReferenceText
        {
            get { return myReferenceText; }
            set
            {
                myReferenceText = value ?? "";
                ScaleFont();
            }
        }

        /// <summary>
        /// The label's size is set from outside and the text follows it, so the label never sizes
        /// itself to its text.
        /// </summary>
        public override bool AutoSize
        {
            get { return base.AutoSize; }
            set { base.AutoSize = false; }
        }

        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            if (myReferenceText.Length == 0)
            {
                ScaleFont();
            }
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            ScaleFont();
        }

        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);
            ScaleFont();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            if (myAntiAliased)
            {
                e.Graphics.TextRenderingHint = TextRenderingHint.AntiAlias;
            }
            base.OnPaint(e);
        }

        private void ScaleFont()
        {
            if (myScaling)
            {
                return;
            }

            string text = myReferenceText.Length > 0 ? myReferenceText : Text;
            Size available = new Size(ClientSize.Width - Padding.Horizontal, ClientSize.Height - Padding.Vertical);
            if (string.IsNullOrEmpty(text) || available.Width <= 0 || available.Height <= 0)
            {
                return;
            }

            myScaling = true;
            try
            {
                using (Font measureFont = new Font(Font.FontFamily, MEASURE_FONT_SIZE, Font.Style))
                {
                    Size measured = TextRenderer.MeasureText(text, measureFont);
                    if (measured.Width <= 0 || measured.Height <= 0)
                    {
                        return;
                    }

                    float scale = Math.Min((float)available.Width / measured.Width, (float)available.Height / measured.Height);
                    float size = Math.Max(MINIMUM_FONT_SIZE, MEASURE_FONT_SIZE * scale);
                    // Rounding makes the text a pixel or two larger at the scaled size than at 100 times
                    // the scale; Mono draws no line that does not fit whole, so the size steps down to fit.
                    while (size > MINIMUM_FONT_SIZE && !TextFits(text, size, available))
                    {
                        size = Math.Max(MINIMUM_FONT_SIZE, size - 0.5f);
                    }
                    if (Math.Abs(Font.Size - size) < 0.1f)
                    {
                        return;
                    }

                    Font oldScaledFont = myScaledFont;
                    myScaledFont = new Font(Font.FontFamily, size, Font.Style);
                    Font = myScaledFont;
                    oldScaledFont?.Dispose();
                }
            }
            finally
            {
                myScaling = false;
            }
        }

        private bool TextFits(string text, float size, Size available)
        {
            using (Font font = new Font(Font.FontFamily, size, Font.Style))
            {
                Size measured = TextRenderer.MeasureText(text, font);
                return measured.Width <= available.Width && measured.Height <= available.Height;
            }
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
            if (disposing)
            {
                myScaledFont?.Dispose();
                myScaledFont = null;
            }
        }
    }
}
