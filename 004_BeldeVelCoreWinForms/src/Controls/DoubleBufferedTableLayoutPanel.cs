using System.ComponentModel;
using System.Windows.Forms;

namespace BeldeVel.Core.WinForms.Controls
{
    /// <summary>
    /// A table layout panel painted through a back buffer, so resizing it does not flicker.
    /// </summary>
    public class DoubleBufferedTableLayoutPanel : TableLayoutPanel
    {
        public DoubleBufferedTableLayoutPanel()
        {
            SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint, true);
            DoubleBuffered = true;
        }

        public DoubleBufferedTableLayoutPanel(IContainer container) : this()
        {
            container?.Add(this);
        }
    }
}
