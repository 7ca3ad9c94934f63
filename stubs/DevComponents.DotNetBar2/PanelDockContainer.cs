// Stand-in for DevComponents.DotNetBar.PanelDockContainer (DevComponents DotNetBar): the panel a DockContainerItem shows.
namespace DevComponents.DotNetBar
{
    public class PanelDockContainer : PanelEx
    {
        public DockContainerItem DockContainerItem { get; set; }
    }
}
