// Stand-in for DevComponents.DotNetBar.PopupContainerControl (DevComponents DotNetBar): the panel a Container pop-up shows; the
// PopupContainerLoad handler fills it.
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    [System.ComponentModel.ToolboxItem(false)]
    public class PopupContainerControl : Panel
    {
        public PopupContainerControl()
        {
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
        }
    }
}
