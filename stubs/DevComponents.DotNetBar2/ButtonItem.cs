// Stand-in for DevComponents.DotNetBar.ButtonItem (DevComponents DotNetBar): a clickable item shown as a button; a click raises
// Click (and toggles Checked where AutoCheckOnClick), a button with sub-items opens them as a drop-down menu.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ButtonItem : PopupItem
    {
        private bool _checked;
        private Image _image;

        public ButtonItem() { }

        public ButtonItem(string name) { Name = name; }

        public ButtonItem(string name, string text) { Name = name; Text = text; }

        public event EventHandler CheckedChanged;

        public eButtonStyle ButtonStyle { get; set; }
        public eImagePosition ImagePosition { get; set; }
        public Size ImageFixedSize { get; set; }
        /// <summary>
        /// The colour table is only stored and not applied to the button, whereas in DotNetBar it
        /// picks the button's colours.
        /// </summary>
        public eButtonColor ColorTable { get; set; }
        public int SubItemsExpandWidth { get; set; }
        public bool AutoCheckOnClick { get; set; }
        public bool AutoExpandOnClick { get; set; }
        public bool SplitButton { get; set; }
        public int FixedSize { get; set; }
        public int ImagePaddingHorizontal { get; set; }
        public int ImagePaddingVertical { get; set; }
        public bool EnableImageAnimation { get; set; }
        /// <summary>
        /// Shortcuts are only kept in the list and pressing one does nothing here, whereas in
        /// DotNetBar it clicks the item.
        /// </summary>
        public System.Collections.Generic.List<eShortcut> Shortcuts { get; } = new System.Collections.Generic.List<eShortcut>();

        public Image Image
        {
            get => _image;
            set { _image = value; if (HasView) UpdateView(View); }
        }

        public bool Checked
        {
            get => _checked;
            set
            {
                if (_checked == value) return;
                _checked = value;
                if (HasView) UpdateView(View);
                OnCheckedChanged(EventArgs.Empty);
            }
        }

        protected virtual void OnCheckedChanged(EventArgs e) => CheckedChanged?.Invoke(this, e);

        protected override Control CreateView()
        {
            var b = new Button { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, Margin = new System.Windows.Forms.Padding(1), FlatStyle = FlatStyle.Flat };
            b.Click += (s, e) => PerformClick();
            return b;
        }

        protected override void UpdateView(Control view)
        {
            var b = (Button)view;
            b.Text = Text;
            b.Image = _image;
            b.TextImageRelation = ImagePosition == eImagePosition.Top ? TextImageRelation.ImageAboveText
                : ImagePosition == eImagePosition.Left ? TextImageRelation.ImageBeforeText : TextImageRelation.Overlay;
            b.BackColor = _checked ? SystemColors.ControlDark : SystemColors.Control;
        }

        /// <summary>What a click on the button does: open the sub-items, toggle Checked where asked, raise Click.</summary>
        public void PerformClick()
        {
            if (PopupType == ePopupType.Container && HasView)
            {
                ShowContainerPopup(View);
                RaiseClick();
                return;
            }
            if (SubItems.Count > 0 && HasView)
            {
                var menu = new ContextMenuStrip();
                foreach (BaseItem sub in SubItems)
                {
                    if (!sub.Visible) continue;
                    BaseItem target = sub;
                    var mi = new ToolStripMenuItem(sub.Text) { Enabled = sub.Enabled };
                    if (sub is ButtonItem bi) { mi.Checked = bi.Checked; mi.Image = bi.Image; }
                    mi.Click += (s, e) => { if (target is ButtonItem t) t.PerformClick(); else target.RaiseClick(); };
                    menu.Items.Add(mi);
                }
                menu.Show(View, new Point(0, View.Height));
                if (!SplitButton) return;
            }
            if (AutoCheckOnClick) Checked = !Checked;
            RaiseClick();
        }
    }
}
