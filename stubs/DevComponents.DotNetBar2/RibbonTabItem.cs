// Stand-in for DevComponents.DotNetBar.RibbonTabItem (DevComponents DotNetBar): one tab of a RibbonControl and its Panel.
namespace DevComponents.DotNetBar
{
    public class RibbonTabItem : BaseItem
    {
        private bool _checked;

        public RibbonPanel Panel { get; set; }

        /// <summary>Whether the tab is the selected one; selecting it shows its panel.</summary>
        public bool Checked
        {
            get => _checked;
            set
            {
                _checked = value;
                if (value && Panel?.Parent is RibbonControl rc) rc.SelectedRibbonTabItem = this;
            }
        }
    }
}
