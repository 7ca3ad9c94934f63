// Stand-in for DevComponents.DotNetBar.TabItem (DevComponents DotNetBar): one tab of a TabStrip (a TabControl's or a docking
// Bar's). It keeps its text and the control (AttachedControl) or dock item (AttachedItem) it shows; a mouse press on the tab
// raises its MouseDown.
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    [ToolboxItem(false), DesignTimeVisible(false)]
    public class TabItem : Component
    {
        private string _text = "";

        public TabItem() { }

        public TabItem(IContainer container) { container?.Add(this); }

        public event MouseEventHandler MouseDown;
        public event MouseEventHandler MouseUp;
        public event System.EventHandler Click;

        public string Name { get; set; } = "";
        public object Tag { get; set; }
        public Control AttachedControl { get; set; }
        public BaseItem AttachedItem { get; set; }
        public eTabItemColor PredefinedColor { get; set; }
        public Image Image { get; set; }
        public Icon Icon { get; set; }
        public bool Visible { get; set; } = true;
        public string Tooltip { get; set; }

        /// <summary>The tab strip that shows this tab.</summary>
        public TabStrip Parent { get; internal set; }

        public Rectangle DisplayRectangle { get; internal set; }

        /// <summary>Colours of a SuperTabItem's tab, where the tab stands for one.</summary>
        internal Rendering.SuperTabItemColorTable ColorTable { get; set; }

        /// <summary>Where the tab's close mark is drawn (empty where the strip shows none).</summary>
        public Rectangle CloseButtonBounds { get; internal set; }

        public string Text
        {
            get => _text;
            set { _text = value ?? ""; Parent?.Invalidate(); }
        }

        internal void RaiseMouseDown(MouseEventArgs e) => MouseDown?.Invoke(this, e);

        internal void RaiseMouseUp(MouseEventArgs e) => MouseUp?.Invoke(this, e);

        internal void RaiseClick() => Click?.Invoke(this, System.EventArgs.Empty);

        public override string ToString() => _text;
    }
}
