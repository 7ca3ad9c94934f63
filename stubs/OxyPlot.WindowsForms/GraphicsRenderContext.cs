// Stand-in for OxyPlot.WindowsForms' GraphicsRenderContext: draws OxyPlot's primitives (lines, polygons, ellipses,
// text) on a System.Drawing Graphics for the PlotView stand-in.
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

namespace OxyPlot.WindowsForms
{
    /// <summary>
    /// Draws OxyPlot's lines, polygons, ellipses and text on a System.Drawing Graphics. Pens,
    /// brushes and fonts are made and disposed inside each call, so Dispose has nothing to free.
    /// Every shape is drawn antialiased because the edgeRenderingMode argument is ignored, whereas
    /// OxyPlot's own context uses that argument to choose between antialiased and sharp edges.
    /// </summary>
    public class GraphicsRenderContext : RenderContextBase, IDisposable
    {
        private readonly Graphics g;

        public GraphicsRenderContext(Graphics graphics)
        {
            g = graphics;
            g.SmoothingMode = SmoothingMode.AntiAlias;
            RendersToScreen = true;
        }

        private static Color C(OxyColor c) => Color.FromArgb(c.A, c.R, c.G, c.B);
        private static PointF P(ScreenPoint p) => new PointF((float)p.X, (float)p.Y);

        private static Pen MakePen(OxyColor stroke, double thickness, double[] dashArray, LineJoin join)
        {
            var pen = new Pen(C(stroke), (float)Math.Max(thickness, 0.1)) { LineJoin = join == LineJoin.Round ? System.Drawing.Drawing2D.LineJoin.Round : join == LineJoin.Bevel ? System.Drawing.Drawing2D.LineJoin.Bevel : System.Drawing.Drawing2D.LineJoin.Miter };
            if (dashArray != null && dashArray.Length > 1 && dashArray.All(d => d > 0))
                pen.DashPattern = dashArray.Select(d => (float)d).ToArray();
            return pen;
        }

        public override void DrawLine(IList<ScreenPoint> points, OxyColor stroke, double thickness, EdgeRenderingMode edgeRenderingMode, double[] dashArray = null, LineJoin lineJoin = LineJoin.Miter)
        {
            if (points.Count < 2 || !stroke.IsVisible() || thickness <= 0) return;
            using (var pen = MakePen(stroke, thickness, dashArray, lineJoin))
                g.DrawLines(pen, points.Select(P).ToArray());
        }

        public override void DrawPolygon(IList<ScreenPoint> points, OxyColor fill, OxyColor stroke, double thickness, EdgeRenderingMode edgeRenderingMode, double[] dashArray = null, LineJoin lineJoin = LineJoin.Miter)
        {
            if (points.Count < 2) return;
            var pts = points.Select(P).ToArray();
            if (fill.IsVisible())
                using (var brush = new SolidBrush(C(fill))) g.FillPolygon(brush, pts);
            if (stroke.IsVisible() && thickness > 0)
                using (var pen = MakePen(stroke, thickness, dashArray, lineJoin)) g.DrawPolygon(pen, pts);
        }

        public override void DrawEllipse(OxyRect rect, OxyColor fill, OxyColor stroke, double thickness, EdgeRenderingMode edgeRenderingMode)
        {
            var r = new RectangleF((float)rect.Left, (float)rect.Top, (float)rect.Width, (float)rect.Height);
            if (fill.IsVisible())
                using (var brush = new SolidBrush(C(fill))) g.FillEllipse(brush, r);
            if (stroke.IsVisible() && thickness > 0)
                using (var pen = new Pen(C(stroke), (float)thickness)) g.DrawEllipse(pen, r);
        }

        private static Font MakeFont(string fontFamily, double fontSize, double fontWeight) =>
            new Font(string.IsNullOrEmpty(fontFamily) ? "Arial" : fontFamily, (float)Math.Max(fontSize, 1) * 0.75f, fontWeight >= 700 ? FontStyle.Bold : FontStyle.Regular);

        public override void DrawText(ScreenPoint p, string text, OxyColor fill, string fontFamily = null, double fontSize = 10, double fontWeight = 400, double rotation = 0, HorizontalAlignment halign = HorizontalAlignment.Left, VerticalAlignment valign = VerticalAlignment.Top, OxySize? maxSize = null)
        {
            if (string.IsNullOrEmpty(text) || !fill.IsVisible()) return;
            using (var font = MakeFont(fontFamily, fontSize, fontWeight))
            using (var brush = new SolidBrush(C(fill)))
            {
                var size = g.MeasureString(text, font);
                if (maxSize != null) size = new SizeF((float)Math.Min(size.Width, maxSize.Value.Width), (float)Math.Min(size.Height, maxSize.Value.Height));
                var dx = halign == HorizontalAlignment.Center ? -size.Width / 2 : halign == HorizontalAlignment.Right ? -size.Width : 0;
                var dy = valign == VerticalAlignment.Middle ? -size.Height / 2 : valign == VerticalAlignment.Bottom ? -size.Height : 0;
                var state = g.Save();
                g.TranslateTransform((float)p.X, (float)p.Y);
                if (Math.Abs(rotation) > double.Epsilon) g.RotateTransform((float)rotation);
                g.DrawString(text, font, brush, new RectangleF(dx, dy, size.Width + 1, size.Height + 1));
                g.Restore(state);
            }
        }

        public override OxySize MeasureText(string text, string fontFamily = null, double fontSize = 10, double fontWeight = 500)
        {
            if (string.IsNullOrEmpty(text)) return OxySize.Empty;
            using (var font = MakeFont(fontFamily, fontSize, fontWeight))
            {
                var size = g.MeasureString(text, font);
                return new OxySize(size.Width, size.Height);
            }
        }

        private readonly Stack<GraphicsState> clips = new Stack<GraphicsState>();

        public override int ClipCount => clips.Count;

        public override void PushClip(OxyRect clippingRectangle)
        {
            clips.Push(g.Save());
            g.SetClip(new RectangleF((float)clippingRectangle.Left, (float)clippingRectangle.Top, (float)clippingRectangle.Width, (float)clippingRectangle.Height), CombineMode.Intersect);
        }

        public override void PopClip() => g.Restore(clips.Pop());

        public void Dispose()
        {
        }
    }
}
