// Stand-in for DevComponents.DotNetBar.Layout.LayoutItemCollection (DevComponents DotNetBar Layout): the items of a LayoutGroup.
using System.Collections.ObjectModel;

namespace DevComponents.DotNetBar.Layout
{
    public class LayoutItemCollection : Collection<LayoutItemBase>
    {
        public void AddRange(LayoutItemBase[] items)
        {
            foreach (LayoutItemBase i in items) Add(i);
        }
    }
}
