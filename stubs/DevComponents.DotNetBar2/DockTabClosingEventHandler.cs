// Stand-in for DevComponents.DotNetBar.DockTabClosingEventHandler (DevComponents DotNetBar).
namespace DevComponents.DotNetBar
{
    public delegate void DockTabClosingEventHandler(object sender, DockTabClosingEventArgs e);
}
