// Stand-in for DevComponents.DotNetBar.RibbonPanel (DevComponents DotNetBar): the panel of one ribbon tab, holding its RibbonBars
// side by side.
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class RibbonPanel : FlowLayoutPanel
    {
        public RibbonPanel()
        {
            WrapContents = false;
            AutoScroll = true;
        }

        public RibbonTabItem RibbonTabItem { get; set; }
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
        public ElementStyle Style { get; } = new ElementStyle();
    }
}
