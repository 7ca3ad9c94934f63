// Stand-in for DevComponents.DotNetBar.DockContainerItem (DevComponents DotNetBar): one docked document of a Bar, shown as a tab;
// Control is what the tab shows.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class DockContainerItem : BaseItem
    {
        private Control _control;

        public DockContainerItem() { }

        public DockContainerItem(string name) { Name = name; }

        public DockContainerItem(string name, string text) { Name = name; Text = text; }

        public Icon Icon { get; set; }
        public Image Image { get; set; }
        public Size MinimumSize { get; set; }

        public Control Control
        {
            get => _control;
            set { _control = value; (Parent as BarItemsOwner)?.Bar.RecalcLayout(); }
        }

        public override string Text
        {
            get => base.Text;
            set { base.Text = value; (Parent as BarItemsOwner)?.Bar.RecalcLayout(); }
        }
    }
}
