// Stand-in for DevComponents.DotNetBar.TabStrip (DevComponents DotNetBar): a row of tabs drawn with System.Drawing. A click
// selects a tab (SelectedTabChanged), a press raises the tab's MouseDown, the close mark on a tab raises TabItemClose.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Lays tabs out in one left-to-right row on each paint and mouse press, each as wide as its
    /// text plus padding and any close mark. Style, TabLayoutType, CanReorderTabs and
    /// CloseButtonVisible are kept but never read, so unlike DotNetBar they change neither the look
    /// nor the layout, tabs cannot be dragged, and the strip shows no close button of its own.
    /// </summary>
    public class TabStrip : Control
    {
        private const int CloseSize = 12;
        private TabItem _selected;

        public TabStrip()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            Tabs = new TabsCollection(this);
            Height = 24;
        }

        public event EventHandler SelectedTabChanged;
        public event TabStripActionEventHandler TabItemClose;

        public TabsCollection Tabs { get; }
        public bool CloseButtonOnTabsVisible { get; set; }
        public bool CloseButtonVisible { get; set; }
        public bool CanReorderTabs { get; set; }
        public Font SelectedTabFont { get; set; }
        public eTabStripStyle Style { get; set; }
        public eTabLayoutType TabLayoutType { get; set; }

        public TabItem SelectedTab
        {
            get => _selected;
            set
            {
                if (ReferenceEquals(_selected, value)) return;
                _selected = value;
                Invalidate();
                SelectedTabChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public int SelectedTabIndex
        {
            get => _selected == null ? -1 : Tabs.IndexOf(_selected);
            set => SelectedTab = value >= 0 && value < Tabs.Count ? Tabs[value] : null;
        }

        internal void OnTabsChanged()
        {
            if (_selected != null && !Tabs.Contains(_selected)) SelectedTab = Tabs.Count > 0 ? Tabs[Tabs.Count - 1] : null;
            else if (_selected == null && Tabs.Count > 0) SelectedTab = Tabs[0];
            else SelectedTabChanged?.Invoke(this, EventArgs.Empty);
            Invalidate();
        }

        private void LayoutTabs(Graphics g)
        {
            int x = 2;
            foreach (TabItem t in Tabs)
            {
                if (!t.Visible) { t.DisplayRectangle = Rectangle.Empty; t.CloseButtonBounds = Rectangle.Empty; continue; }
                Font f = ReferenceEquals(t, _selected) && SelectedTabFont != null ? SelectedTabFont : Font;
                int w = TextRenderer.MeasureText(g, t.Text, f).Width + 12 + (CloseButtonOnTabsVisible ? CloseSize + 4 : 0);
                t.DisplayRectangle = new Rectangle(x, 2, w, Height - 2);
                t.CloseButtonBounds = CloseButtonOnTabsVisible ? CloseRect(t) : Rectangle.Empty;
                x += w + 1;
            }
        }

        private Rectangle CloseRect(TabItem t) =>
            new Rectangle(t.DisplayRectangle.Right - CloseSize - 4, t.DisplayRectangle.Top + (t.DisplayRectangle.Height - CloseSize) / 2, CloseSize, CloseSize);

        public TabItem HitTest(Point p)
        {
            foreach (TabItem t in Tabs)
                if (t.Visible && t.DisplayRectangle.Contains(p)) return t;
            return null;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            LayoutTabs(e.Graphics);
            foreach (TabItem t in Tabs)
            {
                if (!t.Visible) continue;
                bool sel = ReferenceEquals(t, _selected);
                Rectangle r = t.DisplayRectangle;
                e.Graphics.FillRectangle(sel ? SystemBrushes.Window : SystemBrushes.Control, r);
                Color border = SystemColors.ControlDark;
                if (t.ColorTable != null)
                {
                    Color c = (sel ? t.ColorTable.Default.Selected : t.ColorTable.Default.Normal).OuterBorder;
                    if (!c.IsEmpty) border = c;
                }
                using (var pen = new Pen(border)) e.Graphics.DrawRectangle(pen, r.X, r.Y, r.Width - 1, r.Height - 1);
                Font f = sel && SelectedTabFont != null ? SelectedTabFont : Font;
                var tr = new Rectangle(r.X + 6, r.Y, r.Width - 12 - (CloseButtonOnTabsVisible ? CloseSize + 4 : 0), r.Height);
                TextRenderer.DrawText(e.Graphics, t.Text, f, tr, ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.Left);
                if (CloseButtonOnTabsVisible)
                {
                    Rectangle c = CloseRect(t);
                    e.Graphics.DrawLine(SystemPens.ControlDarkDark, c.Left + 2, c.Top + 2, c.Right - 2, c.Bottom - 2);
                    e.Graphics.DrawLine(SystemPens.ControlDarkDark, c.Right - 2, c.Top + 2, c.Left + 2, c.Bottom - 2);
                }
            }
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            using (Graphics g = CreateGraphics()) LayoutTabs(g);
            TabItem t = HitTest(e.Location);
            if (t == null) return;
            if (e.Button == MouseButtons.Left && CloseButtonOnTabsVisible && CloseRect(t).Contains(e.Location))
            {
                SelectedTab = t;
                var args = new TabStripActionEventArgs(t);
                OnTabItemClose(args);
                return;
            }
            SelectedTab = t;
            t.RaiseMouseDown(e);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            TabItem t = HitTest(e.Location);
            if (t == null) return;
            t.RaiseMouseUp(e);
            t.RaiseClick();
        }

        /// <summary>Raises TabItemClose; a handler may close the tab itself or set Cancel.</summary>
        protected internal virtual void OnTabItemClose(TabStripActionEventArgs e) => TabItemClose?.Invoke(this, e);
    }
}
