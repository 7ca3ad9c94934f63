// Stand-in for DevComponents.DotNetBar.SuperTabItem (DevComponents DotNetBar): one tab of a SuperTabControl, showing its
// AttachedControl (a SuperTabControlPanel) while selected.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class SuperTabItem : BaseItem
    {
        public Control AttachedControl { get; set; }
        public Image Image { get; set; }
        public eTabItemColor PredefinedColor { get; set; }
        public bool CloseButtonVisible { get; set; }
        public Rendering.SuperTabItemColorTable TabColor { get; } = new Rendering.SuperTabItemColorTable();

        /// <summary>Whether this tab is the selected one of its control.</summary>
        public bool IsSelected => AttachedControl?.Parent is SuperTabControl c && ReferenceEquals(c.SelectedTab, this);
    }
}
