// Stand-in for DevComponents.DotNetBar.Controls.ComboBoxEx (DevComponents DotNetBar): a System.Windows.Forms.ComboBox with the
// DotNetBar style settings; ComboItem entries show their Text.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class ComboBoxEx : ComboBox
    {
        public eDotNetBarStyle Style { get; set; }
        public Color DisabledBackColor { get; set; } = Color.Empty;
        public string WatermarkText { get; set; } = "";
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
    }
}
