// Stand-in for DevComponents.DotNetBar.RibbonControl (DevComponents DotNetBar): a TabStrip of ribbon tabs above the panel
// (RibbonPanel) of the selected one.
using System;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class RibbonControl : ContainerControl
    {
        private readonly TabStrip _strip = new TabStrip { Dock = DockStyle.Top };
        private bool _syncing;

        public RibbonControl()
        {
            Height = 120;
            Controls.Add(_strip);
            Items = new SubItemsCollection(Sync);
            _strip.SelectedTabChanged += (s, e) => { if (!_syncing) ShowSelected(); };
        }

        public event EventHandler SelectedRibbonTabChanged;

        public SubItemsCollection Items { get; }
        public eDotNetBarStyle Style { get; set; }
        public string LicenseKey { get; set; }

        public RibbonTabItem SelectedRibbonTabItem
        {
            get => _strip.SelectedTab?.AttachedItem as RibbonTabItem;
            set
            {
                foreach (TabItem t in _strip.Tabs)
                    if (ReferenceEquals(t.AttachedItem, value)) _strip.SelectedTab = t;
            }
        }

        /// <summary>Adds a tab with an empty panel and returns it.</summary>
        public RibbonTabItem CreateRibbonTab(string text, string name)
        {
            var panel = new RibbonPanel { Dock = DockStyle.Fill, Visible = false };
            var tab = new RibbonTabItem { Text = text, Name = name, Panel = panel };
            panel.RibbonTabItem = tab;
            Controls.Add(panel);
            Items.Add(tab);
            return tab;
        }

        private void Sync()
        {
            _syncing = true;
            try
            {
                BaseItem selected = _strip.SelectedTab?.AttachedItem;
                _strip.Tabs.Clear();
                TabItem toSelect = null;
                foreach (BaseItem i in Items)
                {
                    // Text and Visible are copied into the strip's tab only when Sync runs;
                    // DotNetBar's ribbon draws each RibbonTabItem itself, while a tab shown here
                    // keeps these copies until Sync runs again.
                    var t = new TabItem { Text = i.Text, Name = i.Name, AttachedItem = i, Visible = i.Visible };
                    _strip.Tabs.Add(t);
                    if (ReferenceEquals(i, selected)) toSelect = t;
                }
                _strip.SelectedTab = toSelect ?? (_strip.Tabs.Count > 0 ? _strip.Tabs[0] : null);
            }
            finally { _syncing = false; }
            ShowSelected();
        }

        private void ShowSelected()
        {
            RibbonTabItem sel = SelectedRibbonTabItem;
            foreach (BaseItem i in Items)
                if (i is RibbonTabItem r && r.Panel != null)
                {
                    if (r.Panel.Parent != this) { r.Panel.Dock = DockStyle.Fill; Controls.Add(r.Panel); }
                    r.Panel.Visible = ReferenceEquals(r, sel);
                }
            sel?.Panel?.BringToFront();
            SelectedRibbonTabChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
