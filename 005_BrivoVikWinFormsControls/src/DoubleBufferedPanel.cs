using System.ComponentModel;

namespace BrivoVik.WinFormsControls;

public class DoubleBufferedPanel : Panel
{
    private IContainer components;

    public DoubleBufferedPanel()
    {
        InitializeComponent();
        // Double buffering paints off-screen first, so repaints of the panel don't flicker.
        DoubleBuffered = true;
    }

    public DoubleBufferedPanel(IContainer container)
    {
        container.Add(this);

        InitializeComponent();
        DoubleBuffered = true;
        // Set explicitly here. ScrollToControl below also stops focus changes from scrolling the
        // panel.
        AutoScroll     = false;
    }

    /// <summary>
    ///     Do not allow scrolling to the position of the control that has focus or when setting focus
    ///     via tab keys
    /// </summary>
    /// <param name="activeControl"></param>
    /// <returns></returns>
    protected override Point ScrollToControl(Control activeControl) => DisplayRectangle.Location;

    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        components = new Container();
    }
}
