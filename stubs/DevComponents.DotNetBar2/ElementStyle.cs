// Stand-in for DevComponents.DotNetBar.ElementStyle (DevComponents DotNetBar): the look (font, colours, borders, corners,
// text alignment) of a control, tree node or item. Every value set is kept and read back; StyleChanged lets an owner repaint.
using System;
using System.ComponentModel;
using System.Drawing;

namespace DevComponents.DotNetBar
{
    [ToolboxItem(false)]
    public class ElementStyle : Component
    {
        private Font _font;
        private Color _textColor = Color.Empty;
        private Color _backColor = Color.Empty;
        private Color _backColor2 = Color.Empty;
        private Color _borderColor = Color.Empty;

        public event EventHandler StyleChanged;

        public string Name { get; set; } = "";
        public string Class { get; set; } = "";
        public object Tag { get; set; }

        /// <summary>
        /// In this stub only Font, TextColor, BackColor, BackColor2 and BorderColor raise
        /// StyleChanged. Setting a scheme part, border, corner, alignment or padding raises
        /// nothing, so an owner that repaints on StyleChanged misses those changes. DotNetBar's
        /// ElementStyle, unlike this stub, also reports changes to its other look properties.
        /// </summary>
        public Font Font { get => _font; set { _font = value; OnStyleChanged(); } }
        public Color TextColor { get => _textColor; set { _textColor = value; OnStyleChanged(); } }
        public Color BackColor { get => _backColor; set { _backColor = value; OnStyleChanged(); } }
        public Color BackColor2 { get => _backColor2; set { _backColor2 = value; OnStyleChanged(); } }
        public int BackColorGradientAngle { get; set; }
        public eColorSchemePart BackColorSchemePart { get; set; }
        public eColorSchemePart BackColor2SchemePart { get; set; }
        public eColorSchemePart TextColorSchemePart { get; set; }

        public eStyleBorderType Border
        {
            get => BorderTop;
            set { BorderTop = value; BorderBottom = value; BorderLeft = value; BorderRight = value; }
        }
        public eStyleBorderType BorderTop { get; set; }
        public eStyleBorderType BorderBottom { get; set; }
        public eStyleBorderType BorderLeft { get; set; }
        public eStyleBorderType BorderRight { get; set; }
        public int BorderWidth
        {
            get => BorderTopWidth;
            set { BorderTopWidth = value; BorderBottomWidth = value; BorderLeftWidth = value; BorderRightWidth = value; }
        }
        public int BorderTopWidth { get; set; }
        public int BorderBottomWidth { get; set; }
        public int BorderLeftWidth { get; set; }
        public int BorderRightWidth { get; set; }
        public Color BorderColor { get => _borderColor; set { _borderColor = value; OnStyleChanged(); } }
        public eColorSchemePart BorderColorSchemePart { get; set; }
        public eColorSchemePart BorderColor2SchemePart { get; set; }
        public eColorSchemePart BorderTopColorSchemePart { get; set; }
        public eColorSchemePart BorderLeftColorSchemePart { get; set; }
        public eColorSchemePart BorderRightColorSchemePart { get; set; }

        public eCornerType CornerType { get; set; }
        public int CornerDiameter { get; set; }
        public eStyleTextAlignment TextAlignment { get; set; }
        public eStyleTextAlignment TextLineAlignment { get; set; }

        public int PaddingLeft { get; set; }
        public int PaddingRight { get; set; }

        /// <summary>The text colour to paint with: the set colour, else the one of its scheme part.</summary>
        public Color GetTextColor() =>
            !_textColor.IsEmpty ? _textColor : ColorScheme.Default.GetColor(TextColorSchemePart);

        protected virtual void OnStyleChanged() => StyleChanged?.Invoke(this, EventArgs.Empty);
    }
}
