// Stand-in for DevComponents.DotNetBar.LabelItem (DevComponents DotNetBar): an item that shows a text, shown as a label.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class LabelItem : BaseItem
    {
        private int _width;
        private Color _foreColor = Color.Empty;

        public LabelItem() { }

        public LabelItem(string name) { Name = name; }

        public LabelItem(string name, string text) { Name = name; Text = text; }

        public StringAlignment TextAlignment { get; set; }
        public StringAlignment TextLineAlignment { get; set; }
        public Image Image { get; set; }
        public Font Font { get; set; }
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public bool WordWrap { get; set; }
        public int Height { get; set; }
        public int PaddingLeft { get; set; }
        public int PaddingRight { get; set; }

        public Color ForeColor
        {
            get => _foreColor;
            set { _foreColor = value; if (HasView) UpdateView(View); }
        }

        /// <summary>Fixed width in pixels; 0 sizes the label to its text.</summary>
        public int Width
        {
            get => _width;
            set { _width = value; if (HasView) UpdateView(View); }
        }

        protected override Control CreateView() => new Label { AutoSize = true, Margin = new System.Windows.Forms.Padding(2, 4, 2, 2) };

        /// <summary>
        /// BackgroundStyle, WordWrap, Height, the paddings and TextLineAlignment are not applied to
        /// the label, which DotNetBar's label item honours; text is always vertically centred.
        /// </summary>
        protected override void UpdateView(Control view)
        {
            var l = (Label)view;
            l.Text = Text;
            if (Font != null) l.Font = Font;
            if (!_foreColor.IsEmpty) l.ForeColor = _foreColor;
            l.Image = Image;
            l.AutoSize = _width <= 0;
            if (_width > 0) l.Width = _width;
            l.TextAlign = TextAlignment == StringAlignment.Center ? ContentAlignment.MiddleCenter
                : TextAlignment == StringAlignment.Far ? ContentAlignment.MiddleRight : ContentAlignment.MiddleLeft;
        }
    }
}
