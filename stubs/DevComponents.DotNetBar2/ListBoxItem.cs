// Stand-in for DevComponents.DotNetBar.ListBoxItem (DevComponents DotNetBar): an entry of a list box with a check state.
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ListBoxItem : BaseItem
    {
        public CheckState CheckState { get; set; }
        public bool IsSelected { get; set; }
    }
}
