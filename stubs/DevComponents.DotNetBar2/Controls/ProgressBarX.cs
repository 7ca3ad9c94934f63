// Stand-in for DevComponents.DotNetBar.Controls.ProgressBarX (DevComponents DotNetBar): a System.Windows.Forms.ProgressBar
// (ProgressType Marquee runs continuously).
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    /// <summary>
    /// DotNetBar's ProgressBarX paints itself rather than deriving from the Windows Forms
    /// ProgressBar.
    /// </summary>
    public class ProgressBarX : ProgressBar
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public new eDotNetBarStyle Style { get; set; }

        public eProgressItemType ProgressType
        {
            get => base.Style == ProgressBarStyle.Marquee ? eProgressItemType.Marquee : eProgressItemType.Standard;
            set => base.Style = value == eProgressItemType.Marquee ? ProgressBarStyle.Marquee : ProgressBarStyle.Continuous;
        }
    }
}
