// Stand-in for DevComponents.DotNetBar.RibbonBarMergeContainer (DevComponents DotNetBar): a panel holding RibbonBars that are
// shown in the main ribbon.
namespace DevComponents.DotNetBar
{
    public class RibbonBarMergeContainer : RibbonPanel
    {
        public ElementStyle StyleMouseOver { get; } = new ElementStyle();
        public ElementStyle StyleMouseDown { get; } = new ElementStyle();
    }
}
