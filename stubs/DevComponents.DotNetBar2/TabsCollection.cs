// Stand-in for DevComponents.DotNetBar.TabsCollection (DevComponents DotNetBar): the tabs of a TabStrip; changes redraw the strip.
using System.Collections.ObjectModel;

namespace DevComponents.DotNetBar
{
    public class TabsCollection : Collection<TabItem>
    {
        private readonly TabStrip _owner;

        internal TabsCollection(TabStrip owner) { _owner = owner; }

        public TabItem this[string name]
        {
            get
            {
                foreach (TabItem t in this)
                    if (t.Name == name) return t;
                return null;
            }
        }

        protected override void InsertItem(int index, TabItem item)
        {
            item.Parent = _owner;
            base.InsertItem(index, item);
            _owner.OnTabsChanged();
        }

        protected override void RemoveItem(int index)
        {
            TabItem t = this[index];
            base.RemoveItem(index);
            if (t.Parent == _owner) t.Parent = null;
            _owner.OnTabsChanged();
        }

        protected override void SetItem(int index, TabItem item)
        {
            item.Parent = _owner;
            base.SetItem(index, item);
            _owner.OnTabsChanged();
        }

        protected override void ClearItems()
        {
            foreach (TabItem t in this) t.Parent = null;
            base.ClearItems();
            _owner.OnTabsChanged();
        }
    }
}
