/*
 * Draws one car's tile from the Push2PassCarModel it is given. The dashboard calls Update with the
 * flash phase and the background choice, which are stored and followed by a repaint request.
 * OnPaint reads the model's current values each time it runs, so the tile shows whatever the
 * latest message left in the model.
 */
namespace BrivoVik.WinFormsControls.Push2Pass;

/// <summary>
/// The dashboard's tile for one car: the car number in the car's colour and the push-to-pass
/// uses left; while push-to-pass is active the tile flashes with the dashboard's flash phase.
/// </summary>
public class Push2PassCarView : Control
{
    private bool _flashOn;
    private bool _blackBackground;

    public Push2PassCarView(Push2PassCarModel aModel)
    {
        Push2PassCarModel = aModel;
        DoubleBuffered = true;
    }

    public Push2PassCarModel Push2PassCarModel { get; }

    public void Update(bool aFlashFlag, bool aBlackBackground)
    {
        _flashOn = aFlashFlag;
        _blackBackground = aBlackBackground;
        // Invalidate only queues a repaint, so model changes made without a call here are not
        // drawn until something else repaints the tile.
        Invalidate();
    }

    protected override void OnPaint(PaintEventArgs e)
    {
        var back = _blackBackground ? Color.Black : Color.White;
        var fore = _blackBackground ? Color.White : Color.Black;
        // The highlight needs both active push-to-pass and the flash phase on; otherwise the plain
        // colours stay.
        if (Push2PassCarModel.PushToPassActive && _flashOn)
        {
            back = Color.LimeGreen;
            fore = Color.Black;
        }

        e.Graphics.Clear(back);
        using (var border = new Pen(Push2PassCarModel.CarColor, 3))
            e.Graphics.DrawRectangle(border, 1, 1, Width - 3, Height - 3);

        // A dash is shown until a message has supplied a remaining count.
        var remaining = Push2PassCarModel.RemainingP2P?.ToString() ?? "-";
        // The font sizes follow the tile height: 60 pixels gives 15 for the number and 10 for the
        // value. The floor of 1 is needed because a Font cannot have a size of zero or less.
        using (var numberFont = new Font(Font.FontFamily, Math.Max(Height / 4f, 1f), FontStyle.Bold))
        using (var valueFont = new Font(Font.FontFamily, Math.Max(Height / 6f, 1f)))
        using (var brush = new SolidBrush(fore))
        using (var format = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center })
        {
            e.Graphics.DrawString(Push2PassCarModel.CarID, numberFont, brush, new RectangleF(0, 0, Width, Height / 2f), format);
            e.Graphics.DrawString(remaining, valueFont, brush, new RectangleF(0, Height / 2f, Width, Height / 2f), format);
        }
    }
}
