// Stand-in for DevComponents.DotNetBar.Controls.RichTextBoxEx (DevComponents DotNetBar): a System.Windows.Forms.RichTextBox with
// a background style.
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class RichTextBoxEx : RichTextBox
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
    }
}
