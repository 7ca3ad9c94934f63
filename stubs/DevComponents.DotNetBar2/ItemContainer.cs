// Stand-in for DevComponents.DotNetBar.ItemContainer (DevComponents DotNetBar): an item that lays out its sub-items
// side by side or one under the other (LayoutOrientation), shown as a flow panel.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ItemContainer : BaseItem
    {
        private eOrientation _orientation = eOrientation.Horizontal;

        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyle { get; } = new ElementStyle();
        public int ItemSpacing { get; set; }
        public eVerticalItemsAlignment VerticalItemAlignment { get; set; }
        public eHorizontalItemsAlignment HorizontalItemAlignment { get; set; }
        public Size MinimumSize { get; set; }
        public Size FixedSize { get; set; }

        public eOrientation LayoutOrientation
        {
            get => _orientation;
            set
            {
                _orientation = value;
                if (HasView) ((FlowLayoutPanel)View).FlowDirection = Direction;
            }
        }

        private FlowDirection Direction =>
            _orientation == eOrientation.Vertical ? FlowDirection.TopDown : FlowDirection.LeftToRight;

        protected override Control CreateView()
        {
            var p = new ItemPanel { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, FlowDirection = Direction };
            p.ShowItems(SubItems);
            return p;
        }

        /// <summary>
        /// UpdateView does nothing, so ItemSpacing, the alignments, MinimumSize and FixedSize never
        /// reach the panel, though DotNetBar lays items out by them.
        /// </summary>
        protected override void UpdateView(Control view) { }

        protected internal override void OnSubItemsChanged()
        {
            if (HasView) ((ItemPanel)View).ShowItems(SubItems);
        }
    }
}
