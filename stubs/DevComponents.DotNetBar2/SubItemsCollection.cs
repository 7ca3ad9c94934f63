// Stand-in for DevComponents.DotNetBar.SubItemsCollection (DevComponents DotNetBar): the items a bar or item holds.
// Adding or removing an item sets its Parent and lets the owner lay its items out again.
using System.Collections.ObjectModel;

namespace DevComponents.DotNetBar
{
    public class SubItemsCollection : Collection<BaseItem>
    {
        private readonly BaseItem _owner;
        private readonly System.Action _changed;

        public SubItemsCollection(BaseItem owner) { _owner = owner; }

        internal SubItemsCollection(System.Action changed) { _changed = changed; }

        public BaseItem this[string name]
        {
            get
            {
                foreach (BaseItem i in this)
                    if (i.Name == name) return i;
                return null;
            }
        }

        public bool Contains(string name) => this[name] != null;

        public void AddRange(BaseItem[] items)
        {
            foreach (BaseItem i in items) Items.Add(Attach(i));
            Changed();
        }

        protected override void InsertItem(int index, BaseItem item)
        {
            base.InsertItem(index, Attach(item));
            Changed();
        }

        protected override void SetItem(int index, BaseItem item)
        {
            base.SetItem(index, Attach(item));
            Changed();
        }

        protected override void RemoveItem(int index)
        {
            this[index].Parent = null;
            base.RemoveItem(index);
            Changed();
        }

        protected override void ClearItems()
        {
            foreach (BaseItem i in this) i.Parent = null;
            base.ClearItems();
            Changed();
        }

        private BaseItem Attach(BaseItem item)
        {
            item.Parent = _owner;
            return item;
        }

        private void Changed()
        {
            _owner?.OnSubItemsChanged();
            _changed?.Invoke();
        }
    }
}
