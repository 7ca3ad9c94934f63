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

        /// <summary>Set by owner-drawn subclasses that paint their items themselves (DrawItem).</summary>
        public bool DisableInternalDrawing { get; set; }

        /// <summary>The colours of the focused item for the Office 2007 styles.</summary>
        protected Rendering.Office2007ButtonItemStateColorTable GetOffice2007StateColorTable() => new Rendering.Office2007ButtonItemStateColorTable();
    }
}
