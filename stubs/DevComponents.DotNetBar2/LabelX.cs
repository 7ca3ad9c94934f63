// Stand-in for DevComponents.DotNetBar.LabelX (DevComponents DotNetBar): a System.Windows.Forms.Label with the DotNetBar text
// alignment settings (TextAlignment/TextLineAlignment set its TextAlign), word wrap and background style.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class LabelX : Label
    {
        private StringAlignment _textAlignment = StringAlignment.Near;
        private StringAlignment _textLineAlignment = StringAlignment.Center;

        public LabelX()
        {
            ApplyAlignment();
        }

        /// <summary>
        /// Nothing in this stub parses link markup in Text, so MarkupLinkClick is raised only by a
        /// subclass calling OnMarkupLinkClick, unlike DotNetBar, which raises it when a markup link
        /// in the label is clicked.
        /// </summary>
        public event MarkupLinkClickEventHandler MarkupLinkClick;

        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public bool WordWrap { get; set; }
        public eDotNetBarStyle Style { get; set; }

        public StringAlignment TextAlignment
        {
            get => _textAlignment;
            set { _textAlignment = value; ApplyAlignment(); }
        }

        public StringAlignment TextLineAlignment
        {
            get => _textLineAlignment;
            set { _textLineAlignment = value; ApplyAlignment(); }
        }

        private void ApplyAlignment()
        {
            int col = (int)_textAlignment, row = (int)_textLineAlignment;
            ContentAlignment[,] map =
            {
                { ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft },
                { ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter },
                { ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight }
            };
            TextAlign = map[col, row];
        }

        protected virtual void OnMarkupLinkClick(MarkupLinkClickEventArgs e) => MarkupLinkClick?.Invoke(this, e);
    }
}
