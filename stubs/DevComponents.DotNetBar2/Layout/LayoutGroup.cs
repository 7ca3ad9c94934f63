// Stand-in for DevComponents.DotNetBar.Layout.LayoutGroup (DevComponents DotNetBar Layout): items laid out in rows, left to
// right, each as wide as its Width (pixels, or percent of the row where WidthType is Percent); a row full moves on to the next.
using System;
using System.Drawing;

namespace DevComponents.DotNetBar.Layout
{
    public class LayoutGroup : LayoutItemBase
    {
        public LayoutItemCollection Items { get; } = new LayoutItemCollection();

        internal override void Arrange(Rectangle bounds, Graphics g, Font font)
        {
            int x = bounds.X, y = bounds.Y, rowHeight = 0;
            foreach (LayoutItemBase i in Items)
            {
                if (!i.Visible) continue;
                int w = i.WidthType == eLayoutSizeType.Percent ? bounds.Width * i.Width / 100 : i.Width;
                w = Math.Max(w, i.MinSize.Width);
                int h = i.Height;
                h = Math.Max(h, i.MinSize.Height);
                if (x > bounds.X && x + w > bounds.Right + 1)
                {
                    x = bounds.X;
                    y += rowHeight;
                    rowHeight = 0;
                }
                i.Arrange(new Rectangle(x, y, Math.Min(w, bounds.Width), h), g, font);
                x += w;
                rowHeight = Math.Max(rowHeight, h);
            }
        }
    }
}
