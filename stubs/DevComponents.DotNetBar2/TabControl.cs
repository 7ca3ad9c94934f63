// Stand-in for DevComponents.DotNetBar.TabControl (DevComponents DotNetBar): a TabStrip above the control of the selected tab
// (its AttachedControl, filling the rest).
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Shows only the selected tab's AttachedControl below the strip; Style, TabLayoutType,
    /// CanReorderTabs and CloseButtonVisible reach only that strip, which keeps them unused, unlike
    /// DotNetBar.
    /// </summary>
    public class TabControl : ContainerControl, ISupportInitialize
    {
        private readonly TabStrip _strip = new TabStrip { Dock = DockStyle.Top };

        public TabControl()
        {
            Controls.Add(_strip);
            _strip.SelectedTabChanged += (s, e) => { ShowSelected(); SelectedTabChanged?.Invoke(this, e); };
            _strip.TabItemClose += (s, e) => TabItemClose?.Invoke(this, e);
        }

        public event EventHandler SelectedTabChanged;
        public event TabStripActionEventHandler TabItemClose;

        public TabsCollection Tabs => _strip.Tabs;
        public TabStrip TabStrip => _strip;
        public TabItem SelectedTab { get => _strip.SelectedTab; set => _strip.SelectedTab = value; }
        public int SelectedTabIndex { get => _strip.SelectedTabIndex; set => _strip.SelectedTabIndex = value; }
        public bool CanReorderTabs { get => _strip.CanReorderTabs; set => _strip.CanReorderTabs = value; }
        public bool CloseButtonOnTabsVisible { get => _strip.CloseButtonOnTabsVisible; set => _strip.CloseButtonOnTabsVisible = value; }
        public bool CloseButtonVisible { get => _strip.CloseButtonVisible; set => _strip.CloseButtonVisible = value; }
        public Font SelectedTabFont { get => _strip.SelectedTabFont; set => _strip.SelectedTabFont = value; }
        public eTabStripStyle Style { get => _strip.Style; set => _strip.Style = value; }
        public eTabLayoutType TabLayoutType { get => _strip.TabLayoutType; set => _strip.TabLayoutType = value; }

        private void ShowSelected()
        {
            foreach (TabItem t in Tabs)
            {
                Control c = t.AttachedControl;
                if (c == null) continue;
                if (c.Parent != this) { c.Dock = DockStyle.Fill; Controls.Add(c); }
                c.Visible = ReferenceEquals(t, SelectedTab);
            }
            SelectedTab?.AttachedControl?.BringToFront();
        }

        public override void Refresh()
        {
            ShowSelected();
            base.Refresh();
        }

        public void BeginInit() { }

        public void EndInit() => ShowSelected();
    }
}
