// Stand-in for DevComponents.DotNetBar.RibbonBar (DevComponents DotNetBar): a bar that shows its Items side by side as plain
// clickable controls (buttons, check boxes, text boxes, lists, sliders; containers as nested flow panels) with its Text as a
// title line below.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class RibbonBar : ContainerControl
    {
        private readonly ItemPanel _panel;
        private readonly Label _title;
        private bool _titleVisible = true;

        public RibbonBar()
        {
            _panel = new ItemPanel { Dock = DockStyle.Fill, AutoScroll = false, FlowDirection = FlowDirection.LeftToRight };
            _title = new Label { Dock = DockStyle.Bottom, Height = 16, TextAlign = ContentAlignment.MiddleCenter, ForeColor = SystemColors.GrayText };
            Controls.Add(_panel);
            Controls.Add(_title);
            Items = new SubItemsCollection(RecalcLayout);
        }

        public SubItemsCollection Items { get; }

        public string LicenseKey { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public bool AutoOverflowEnabled { get; set; }
        public bool ContainerControlProcessDialogKey { get; set; }
        public bool DragDropSupport { get; set; }
        public int ItemSpacing { get; set; }
        public eOrientation LayoutOrientation { get; set; }
        public eHorizontalItemsAlignment HorizontalItemAlignment { get; set; }
        public eVerticalItemsAlignment VerticalItemAlignment { get; set; }
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle BackgroundMouseOverStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyleMouseOver { get; } = new ElementStyle();

        public bool TitleVisible
        {
            get => _titleVisible;
            set { _titleVisible = value; _title.Visible = value && !string.IsNullOrEmpty(Text); }
        }

        public override string Text
        {
            get => base.Text;
            set
            {
                base.Text = value;
                _title.Text = value;
                _title.Visible = _titleVisible && !string.IsNullOrEmpty(value);
            }
        }

        /// <summary>Shows the current items again, in their order.</summary>
        public void RecalcLayout()
        {
            _panel.FlowDirection = LayoutOrientation == eOrientation.Vertical ? FlowDirection.TopDown : FlowDirection.LeftToRight;
            _panel.ShowItems(Items);
            SizeToItems();
        }

        /// <summary>
        /// A bar made in code without a size (a worksheet's or plug-in's bar) takes, in the ribbon,
        /// the width its items need, as DotNetBar's ribbon lays it out; a bar given a size keeps it,
        /// made larger where its items need more, so that none is cut at its edge (the ribbon scrolls).
        /// A bar docked at the top or bottom of a worksheet wraps its items into rows and takes the
        /// height they need at its width.
        /// </summary>
        private void SizeToItems()
        {
            int title = _titleVisible && !string.IsNullOrEmpty(Text) ? _title.Height : 0;
            if (Parent is RibbonPanel)
            {
                _panel.WrapContents = false;
                Size need = _panel.GetPreferredSize(Size.Empty) + new Size(8, title);
                if (Width <= 1 || Height <= 1) Size = new Size(need.Width, 90);
                else Size = new Size(Math.Max(Width, need.Width), Math.Max(Height, need.Height));
            }
            else if ((Dock == DockStyle.Top || Dock == DockStyle.Bottom) && Width > 1)
            {
                _panel.WrapContents = true;
                Height = _panel.GetPreferredSize(new Size(Width, 0)).Height + title;
            }
        }

        protected override void OnParentChanged(EventArgs e)
        {
            base.OnParentChanged(e);
            SizeToItems();
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            SizeToItems();
        }

        protected override void OnDockChanged(EventArgs e)
        {
            base.OnDockChanged(e);
            SizeToItems();
        }

        public BaseItem GetItem(string name)
        {
            foreach (BaseItem i in Items)
                if (i.Name == name) return i;
            return null;
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            RecalcLayout();
        }
    }
}
