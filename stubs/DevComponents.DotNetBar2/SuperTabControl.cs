// Stand-in for DevComponents.DotNetBar.SuperTabControl (DevComponents DotNetBar): a TabStrip above the panel of the selected
// SuperTabItem; selecting a tab raises SelectedTabChanged.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Rebuilds its TabStrip's tabs from Tabs on each change, keeping the selected item or else the
    /// first, and shows only the selected item's AttachedControl. ReorderTabsEnabled and TabStyle
    /// are kept but never read, so unlike DotNetBar tabs cannot be dragged to a new place and the
    /// style leaves the look unchanged.
    /// </summary>
    public class SuperTabControl : ContainerControl, ISupportInitialize
    {
        private readonly TabStrip _strip = new TabStrip { Dock = DockStyle.Top };
        private readonly BaseItem _owner = new BaseItem();
        private bool _syncing;

        public SuperTabControl()
        {
            Controls.Add(_strip);
            Tabs = new SubItemsCollection(Sync);
            // OldValue is null here, where DotNetBar gives the tab selected before.
            _strip.SelectedTabChanged += (s, e) => { if (!_syncing) { ShowSelected(); SelectedTabChanged?.Invoke(this, new SuperTabStripSelectedTabChangedEventArgs(null, SelectedTab)); } };
        }

        public event EventHandler<SuperTabStripSelectedTabChangedEventArgs> SelectedTabChanged;

        public void BeginInit() { }

        public void EndInit() => ShowSelected();

        public SubItemsCollection Tabs { get; }
        public SuperTabControlBox ControlBox { get; } = new SuperTabControlBox();
        public Rendering.SuperTabColorTable TabStripColor { get; set; }
        public bool ReorderTabsEnabled { get; set; }
        public eSuperTabStyle TabStyle { get; set; }
        public Font TabFont { get => _strip.Font; set => _strip.Font = value; }
        public Font SelectedTabFont { get => _strip.SelectedTabFont; set => _strip.SelectedTabFont = value; }
        public bool CloseButtonOnTabsVisible { get => _strip.CloseButtonOnTabsVisible; set => _strip.CloseButtonOnTabsVisible = value; }

        public SuperTabItem SelectedTab
        {
            get => _strip.SelectedTab?.AttachedItem as SuperTabItem;
            set
            {
                foreach (TabItem t in _strip.Tabs)
                    if (ReferenceEquals(t.AttachedItem, value)) _strip.SelectedTab = t;
            }
        }

        public int SelectedTabIndex
        {
            get => SelectedTab == null ? -1 : Tabs.IndexOf(SelectedTab);
            set { if (value >= 0 && value < Tabs.Count) SelectedTab = Tabs[value] as SuperTabItem; }
        }

        private void Sync()
        {
            _syncing = true;
            try
            {
                BaseItem selected = _strip.SelectedTab?.AttachedItem;
                _strip.Tabs.Clear();
                TabItem toSelect = null;
                foreach (BaseItem i in Tabs)
                {
                    var t = new TabItem { Text = i.Text, Name = i.Name, AttachedItem = i, Visible = i.Visible };
                    if (i is SuperTabItem st) t.ColorTable = st.TabColor;
                    _strip.Tabs.Add(t);
                    if (ReferenceEquals(i, selected)) toSelect = t;
                    i.TextChanged -= OnTabTextChanged;
                    i.TextChanged += OnTabTextChanged;
                }
                _strip.SelectedTab = toSelect ?? (_strip.Tabs.Count > 0 ? _strip.Tabs[0] : null);
            }
            finally { _syncing = false; }
            ShowSelected();
        }

        private void OnTabTextChanged(object sender, EventArgs e)
        {
            foreach (TabItem t in _strip.Tabs)
                if (ReferenceEquals(t.AttachedItem, sender)) t.Text = ((BaseItem)sender).Text;
        }

        private void ShowSelected()
        {
            SuperTabItem sel = SelectedTab;
            foreach (BaseItem i in Tabs)
            {
                if (i is SuperTabItem s && s.AttachedControl != null)
                {
                    if (s.AttachedControl.Parent != this) Controls.Add(s.AttachedControl);
                    s.AttachedControl.Dock = DockStyle.Fill;
                    s.AttachedControl.Visible = ReferenceEquals(s, sel);
                }
            }
            sel?.AttachedControl?.BringToFront();
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            ShowSelected();
        }
    }
}
