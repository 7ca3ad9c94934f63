// Stand-in for DevComponents.DotNetBar.Bar (DevComponents DotNetBar), as a document-docking bar: its Items are
// DockContainerItems, shown as tabs on a TabStrip (DockTabControl) above the selected item's Control. Closing a tab goes through
// its DotNetBarManager's DockTabClosing/DockTabClosed.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class Bar : ContainerControl, ISupportInitialize
    {
        private readonly TabStrip _strip = new TabStrip { Dock = DockStyle.Top, Height = 25 };
        private readonly BarItemsOwner _owner;
        private bool _syncing;

        public Bar()
        {
            _owner = new BarItemsOwner(this);
            Controls.Add(_strip);
            _strip.SelectedTabChanged += (s, e) => { if (!_syncing) OnStripSelectionChanged(); };
            _strip.TabItemClose += (s, e) =>
            {
                if (e.Tab.AttachedItem is DockContainerItem item) CloseDockTab(item, eEventSource.Mouse);
            };
        }

        public event DockTabChangeEventHandler DockTabChange;

        public Bar(string text) : this() { Text = text; }

        public SubItemsCollection Items => _owner.SubItems;

        /// <summary>The tab strip that shows the bar's documents.</summary>
        public TabStrip DockTabControl => _strip;

        /// <summary>
        /// The style is only stored and never changes how this bar draws, whereas in DotNetBar it
        /// chooses the bar's look.
        /// </summary>
        public eDotNetBarStyle Style { get; set; }
        public eLayoutType LayoutType { get; set; }
        public bool AlwaysDisplayDockTab { get; set; }
        public bool CanCustomize { get; set; }
        /// <summary>
        /// These docking flags and the ones around them are only stored, whereas in DotNetBar they
        /// limit where the user may dock, undock or hide the bar.
        /// </summary>
        public bool CanDockBottom { get; set; }
        public bool CanDockDocument { get; set; }
        public bool CanDockLeft { get; set; }
        public bool CanDockRight { get; set; }
        public bool CanDockTop { get; set; }
        public bool CanHide { get; set; }
        public bool CanUndock { get; set; }
        public bool IsMaximized { get; set; }
        public bool Stretch { get; set; }
        public eTabStripAlignment DockTabAlignment { get; set; }
        internal DotNetBarManager Manager { get; set; }

        public bool DockTabCloseButtonVisible
        {
            get => _strip.CloseButtonOnTabsVisible;
            set { _strip.CloseButtonOnTabsVisible = value; _strip.Invalidate(); }
        }

        public int DockTabStripHeight
        {
            get => _strip.Visible ? _strip.Height : 0;
            set { _strip.Visible = value > 0; if (value > 0) _strip.Height = value; }
        }

        public DockContainerItem SelectedDockContainerItem
        {
            get => _strip.SelectedTab?.AttachedItem as DockContainerItem;
            set
            {
                int i = value == null ? -1 : Items.IndexOf(value);
                if (i >= 0) SelectedDockTab = i;
            }
        }

        public int SelectedDockTab
        {
            get => SelectedDockContainerItem == null ? -1 : Items.IndexOf(SelectedDockContainerItem);
            set
            {
                RecalcLayout();
                foreach (TabItem t in _strip.Tabs)
                    if (value >= 0 && value < Items.Count && ReferenceEquals(t.AttachedItem, Items[value])) _strip.SelectedTab = t;
            }
        }

        /// <summary>Brings tabs and shown controls in line with the items.</summary>
        public void RecalcLayout()
        {
            if (_syncing) return;
            _syncing = true;
            try
            {
                BaseItem selected = _strip.SelectedTab?.AttachedItem;
                _strip.Tabs.Clear();
                TabItem toSelect = null;
                foreach (BaseItem i in Items)
                {
                    var t = new TabItem { Text = i.Text, Name = i.Name, AttachedItem = i, Tag = i };
                    if (i is DockContainerItem d) t.AttachedControl = d.Control;
                    _strip.Tabs.Add(t);
                    if (ReferenceEquals(i, selected)) toSelect = t;
                }
                _strip.SelectedTab = toSelect ?? (_strip.Tabs.Count > 0 ? _strip.Tabs[0] : null);
            }
            finally { _syncing = false; }
            ShowSelected();
        }

        private void OnStripSelectionChanged()
        {
            ShowSelected();
        }

        private DockContainerItem _shown;

        private void ShowSelected()
        {
            var item = SelectedDockContainerItem;
            foreach (BaseItem i in Items)
            {
                if (i is DockContainerItem d && d.Control != null)
                {
                    if (d.Control.Parent != this) { d.Control.Dock = DockStyle.Fill; Controls.Add(d.Control); }
                    d.Control.Visible = ReferenceEquals(d, item);
                }
            }
            foreach (Control c in Controls)
            {
                if (c == _strip) continue;
                bool owned = false;
                foreach (BaseItem i in Items) if (i is DockContainerItem d && d.Control == c) owned = true;
                if (!owned) c.Visible = false;
            }
            item?.Control?.BringToFront();
            if (!ReferenceEquals(_shown, item))
            {
                DockContainerItem old = _shown;
                _shown = item;
                var e = new DockTabChangeEventArgs(old, item);
                DockTabChange?.Invoke(this, e);
                Manager?.OnDockTabChange(this, e);
            }
        }

        /// <summary>Closes a docked tab: asks the manager's DockTabClosing, removes the item unless cancelled, then DockTabClosed.</summary>
        public void CloseDockTab(DockContainerItem item) => CloseDockTab(item, eEventSource.Code);

        private void CloseDockTab(DockContainerItem item, eEventSource source)
        {
            if (item == null || !Items.Contains(item)) return;
            var e = new DockTabClosingEventArgs(item, source);
            Manager?.OnDockTabClosing(this, e);
            if (e.Cancel) return;
            Items.Remove(item);
            if (item.Control != null && item.Control.Parent == this) Controls.Remove(item.Control);
            Manager?.OnDockTabClosed(this, item);
        }

        protected override void OnParentChanged(EventArgs e)
        {
            base.OnParentChanged(e);
            if (Parent is DockSite site && site.Manager != null) Manager = site.Manager;
        }

        public void BeginInit() { }

        public void EndInit() => RecalcLayout();
    }
}
