namespace BrivoVik.WinFormsControls.ProgressBars;

/// <summary>
/// A small modal window with a caption and a running (marquee) progress bar, shown with
/// ShowDialog while a background worker runs; the worker's completion closes it.
/// </summary>
public class ContinuousProgressForm : Form
{
    public ContinuousProgressForm(string aCaption)
    {
        Text = aCaption;
        FormBorderStyle = FormBorderStyle.FixedDialog;
        ControlBox = false;
        ShowInTaskbar = false;
        StartPosition = FormStartPosition.CenterParent;
        ClientSize = new Size(320, 70);

        var label = new Label { Text = aCaption, Dock = DockStyle.Top, Height = 28, TextAlign = ContentAlignment.MiddleCenter };
        var bar = new ProgressBar { Style = ProgressBarStyle.Marquee, MarqueeAnimationSpeed = 30, Dock = DockStyle.Bottom, Height = 24 };
        Controls.Add(bar);
        Controls.Add(label);
    }
}
