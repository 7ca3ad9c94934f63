// Stand-in for DevComponents.DotNetBar.SuperTabControlPanel (DevComponents DotNetBar): the panel of one SuperTabItem.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class SuperTabControlPanel : Panel
    {
        public SuperTabItem TabItem { get; set; }
        public Color CanvasColor { get; set; }
        public ElementStyle Style { get; } = new ElementStyle();
    }
}
