// Stand-in for DevComponents.DotNetBar.Layout.LayoutControl (DevComponents DotNetBar Layout): a panel that places its controls
// as the items of its RootGroup say, each with its label.
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Layout
{
    public class LayoutControl : Panel
    {
        public LayoutGroup RootGroup { get; } = new LayoutGroup();

        protected override void OnLayout(LayoutEventArgs levent)
        {
            base.OnLayout(levent);
            AddLabels(RootGroup);
            using (var g = CreateGraphics())
                RootGroup.Arrange(DisplayRectangle, g, Font);
        }

        private void AddLabels(LayoutGroup group)
        {
            foreach (LayoutItemBase i in group.Items)
            {
                if (i is LayoutGroup sub) AddLabels(sub);
                else if (i is LayoutControlItem ci)
                {
                    Label l = ci.GetLabel();
                    if (l.Parent != this) Controls.Add(l);
                }
            }
        }
    }
}
