/*
 * Draws every plugin icon in code as a Bitmap of the requested size. Each public method hands a
 * drawing delegate to Render. Render paints on a canvas four times the size, scaled so the
 * delegate can work in fixed coordinates from 0 to 100, and then downsamples to the final size.
 * RoundedRect builds the rounded shapes used by several icons. Play and Stop take an enabled flag
 * that swaps their colour for the grey Disabled colour. Each call returns a new bitmap that the
 * caller owns.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;

namespace BrivoVik.CalvaLor;

/// <summary>
/// Tutte le immagini usate dal plugin sono disegnate qui al momento:
/// nessun file immagine da aggiornare.
/// </summary>
internal static class IconFactory
{
    /// <summary>
    /// Shared palette. Dashboard reuses three of these colours for its tiles, so they match the
    /// other buttons.
    /// </summary>
    private static readonly Color ExcelGreen = Color.FromArgb(33, 115, 70);
    private static readonly Color PlayGreen = Color.FromArgb(38, 122, 0);
    private static readonly Color StopRed = Color.FromArgb(238, 0, 0);
    private static readonly Color Disabled = Color.FromArgb(160, 160, 160);
    private static readonly Color LogBlue = Color.FromArgb(60, 90, 160);
    private static readonly Color SamplesPurple = Color.FromArgb(120, 70, 160);

    /// <summary>
    /// Draws a page with a folded corner, a large centred X, a rounded label strip across the upper
    /// left and a downward arrow at the lower right, all in the 0 to 100 space set up by Render.
    /// </summary>
    public static Bitmap Excel(int size) => Render(size, g =>
    {
        PointF[] page = [new(22, 4), new(62, 4), new(78, 20), new(78, 88), new(22, 88)];
        // Shapes are painted in order, so later ones cover earlier ones. The fold sits over the
        // page fill, and the label strip is painted over part of the page and the X.
        using (var fill = new SolidBrush(Color.FromArgb(246, 246, 246))) g.FillPolygon(fill, page);
        using (var edge = new Pen(Color.FromArgb(200, 200, 200), 1.5f)) g.DrawPolygon(edge, page);
        using (var fold = new SolidBrush(Color.FromArgb(190, 190, 190))) g.FillPolygon(fold, new PointF[] { new(62, 4), new(78, 20), new(62, 20) });
        using (var x = new SolidBrush(ExcelGreen))
        {
            using var font = new Font("Arial", 66, FontStyle.Bold, GraphicsUnit.Pixel);
            using var format = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center };
            g.DrawString("X", font, x, new RectangleF(18, 20, 64, 70), format);
        }
        using (var lid = RoundedRect(3, 18, 58, 20, 3)) using (var brush = new SolidBrush(ExcelGreen)) g.FillPath(brush, lid);
        using (var label = new SolidBrush(Color.White))
        {
            using var font = new Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Pixel);
            // NoWrap and NoClip keep the label on one line even if the text is slightly wider than
            // its 58 by 20 strip.
            using var format = new StringFormat(StringFormatFlags.NoWrap | StringFormatFlags.NoClip) { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center };
            g.DrawString("EXCEL", font, label, new RectangleF(3, 18, 58, 20), format);
        }
        using (var down = new SolidBrush(ExcelGreen)) g.FillPolygon(down, new PointF[] { new(77, 58), new(89, 58), new(89, 76), new(97, 76), new(83, 94), new(69, 76), new(77, 76) });
    });

    /// <summary>
    /// A taller page with a folded corner, carrying three rounded blue lines; the third line stops
    /// at 58, so it is shorter than the other two.
    /// </summary>
    public static Bitmap Log(int size) => Render(size, g =>
    {
        PointF[] page = [new(18, 4), new(62, 4), new(82, 24), new(82, 96), new(18, 96)];
        using (var fill = new SolidBrush(Color.FromArgb(250, 250, 250))) g.FillPolygon(fill, page);
        using (var edge = new Pen(Color.FromArgb(190, 190, 190), 1.5f)) g.DrawPolygon(edge, page);
        using (var fold = new SolidBrush(Color.FromArgb(190, 190, 190))) g.FillPolygon(fold, new PointF[] { new(62, 4), new(82, 24), new(62, 24) });
        using (var line = new Pen(LogBlue, 5) { StartCap = LineCap.Round, EndCap = LineCap.Round })
        {
            g.DrawLine(line, 28, 38, 72, 38);
            g.DrawLine(line, 28, 54, 72, 54);
            g.DrawLine(line, 28, 70, 58, 70);
        }
    });

    /// <summary>
    /// Two grey axes meet at (10, 90). A purple polyline then passes through five points, each
    /// marked with an 8-unit dot centred by offsetting X and Y by half the diameter.
    /// </summary>
    public static Bitmap Samples(int size) => Render(size, g =>
    {
        using (var axes = new Pen(Color.FromArgb(190, 190, 190), 4))
        {
            g.DrawLine(axes, 10, 90, 90, 90);
            g.DrawLine(axes, 10, 90, 10, 10);
        }
        PointF[] points = [new(18, 70), new(34, 50), new(50, 62), new(66, 30), new(82, 40)];
        using (var line = new Pen(SamplesPurple, 5) { LineJoin = LineJoin.Round, StartCap = LineCap.Round, EndCap = LineCap.Round })
            g.DrawLines(line, points);
        using (var brush = new SolidBrush(SamplesPurple))
            foreach (PointF p in points) g.FillEllipse(brush, p.X - 4, p.Y - 4, 8, 8);
    });

    public static Bitmap Dashboard(int size) => Render(size, g =>
    {
        // Quattro mattonelle nei colori degli altri pulsanti.
        Color[] blocks = [ExcelGreen, LogBlue, SamplesPurple, Color.FromArgb(214, 120, 30)];
        int i = 0;
        // A 2 by 2 grid where each tile starts at 10 + index * 42 and has a side of 38, leaving a
        // 4-unit gap. For r = 1, c = 0 the tile spans (10, 52) to (48, 90). The index i advances
        // row by row, so colours fill left to right, then top to bottom.
        for (int r = 0; r < 2; r++)
        for (int c = 0; c < 2; c++)
            using (var path = RoundedRect(10 + c * 42, 10 + r * 42, 38, 38, 6))
            using (var brush = new SolidBrush(blocks[i++])) g.FillPath(brush, path);
    });

    public static Bitmap CarDashboard(int size) => Render(size, g =>
    {
        // Tabella: cornice con intestazione verde e griglia di celle.
        using (var frame = new Pen(Color.FromArgb(150, 150, 150), 4))
        {
            // The frame spans x 10 to 90 and y 14 to 86. The line at y 34 closes off the header
            // band, which the green bar from y 20 to 30 fills.
            g.DrawRectangle(frame, 10, 14, 80, 72);
            g.DrawLine(frame, 10, 34, 90, 34);
        }
        using (var header = new SolidBrush(ExcelGreen)) g.FillRectangle(header, 16, 20, 68, 10);
        using (var grid = new Pen(Color.FromArgb(190, 190, 190), 3))
        {
            // Two horizontal and two vertical lines below the header split the body into three
            // rows and three columns.
            g.DrawLine(grid, 10, 52, 90, 52);
            g.DrawLine(grid, 10, 69, 90, 69);
            g.DrawLine(grid, 38, 34, 38, 86);
            g.DrawLine(grid, 64, 34, 64, 86);
        }
    });

    public static Bitmap Settings(int size) => Render(size, g =>
    {
        // Pulsante impostazioni: tre cursori con il loro pomello.
        PointF[] knob = [new(65, 25), new(35, 50), new(70, 75)];
        // Each track is a horizontal line from 14 to 86 at its knob's Y. Knobs are 22-unit circles
        // centred by subtracting 11, drawn after the tracks so they sit on top.
        using (var track = new Pen(Color.FromArgb(150, 150, 150), 6) { StartCap = LineCap.Round, EndCap = LineCap.Round })
            for (int i = 0; i < 3; i++) g.DrawLine(track, 14, knob[i].Y, 86, knob[i].Y);
        using (var brush = new SolidBrush(LogBlue))
            foreach (PointF p in knob) g.FillEllipse(brush, p.X - 11, p.Y - 11, 22, 22);
    });

    public static Bitmap Play(int size, bool enabled)
    {
        // The colour is chosen before Render, so the delegate captures a fixed value and the same
        // triangle is drawn in grey when disabled.
        Color color = enabled ? PlayGreen : Disabled;
        return Render(size, g =>
        {
            PointF[] triangle = [new(22, 12), new(88, 50), new(22, 88)];
            using (var brush = new SolidBrush(color)) g.FillPolygon(brush, triangle);
            // Outlining the filled triangle with a 9-unit round-joined pen rounds its corners and
            // makes it slightly larger.
            using (var pen = new Pen(color, 9) { LineJoin = LineJoin.Round }) g.DrawPolygon(pen, triangle);
        });
    }

    public static Bitmap Stop(int size, bool enabled)
    {
        Color color = enabled ? StopRed : Disabled;
        return Render(size, g =>
        {
            // A single rounded square with a corner radius of 14, filled solid.
            using var square = RoundedRect(10, 10, 80, 80, 14);
            using var brush = new SolidBrush(color);
            g.FillPath(brush, square);
        });
    }

    // Disegna su canvas 4x supersampled e scala: trattini e triangoli netti
    // anche a 16px.
    private static Bitmap Render(int size, Action<Graphics> draw)
    {
        // Example: size 16 gives a 64-pixel canvas and a scale of 0.64, so the point (100, 100)
        // lands on the canvas corner at (64, 64). The canvas is cleared to transparent, so any
        // area left undrawn stays see-through after downsampling.
        int big = size * 4;
        using var hi = new Bitmap(big, big);
        using (var g = Graphics.FromImage(hi))
        {
            g.SmoothingMode = SmoothingMode.AntiAlias;
            g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit;
            g.Clear(Color.Transparent);
            g.ScaleTransform(big / 100f, big / 100f);
            draw(g);
        }
        // The small bitmap is returned undisposed for the caller, while the large canvas is
        // disposed by its using declaration when Render returns. Bicubic interpolation with
        // high-quality pixel offset blends the extra canvas pixels into smooth edges at the final
        // size.
        var small = new Bitmap(size, size);
        using (var g = Graphics.FromImage(small))
        {
            g.InterpolationMode = InterpolationMode.HighQualityBicubic;
            g.PixelOffsetMode = PixelOffsetMode.HighQuality;
            g.DrawImage(hi, 0, 0, size, size);
        }
        return small;
    }

    /// <summary>
    /// Builds the outline clockwise from the top-left corner. Each arc covers a quarter turn inside
    /// a square of side 2r in one corner, and CloseFigure joins the last arc back to the first.
    /// Example: x 10, w 80, r 14 places the top-right arc's box from x 62 to 90. The caller
    /// disposes the returned path.
    /// </summary>
    private static GraphicsPath RoundedRect(float x, float y, float w, float h, float r)
    {
        var path = new GraphicsPath();
        float d = r * 2;
        path.AddArc(x, y, d, d, 180, 90);
        path.AddArc(x + w - d, y, d, d, 270, 90);
        path.AddArc(x + w - d, y + h - d, d, d, 0, 90);
        path.AddArc(x, y + h - d, d, d, 90, 90);
        path.CloseFigure();
        return path;
    }
}
