// Stand-in for DevComponents.DotNetBar.Controls.Slider (DevComponents DotNetBar): a System.Windows.Forms.TrackBar with a label.
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class Slider : TrackBar
    {
        public Slider()
        {
            TickStyle = TickStyle.None;
        }

        public int LabelWidth { get; set; }
        public bool LabelVisible { get; set; }
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public eDotNetBarStyle Style { get; set; }
    }
}
