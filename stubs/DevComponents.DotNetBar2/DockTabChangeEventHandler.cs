// Stand-in for DevComponents.DotNetBar.DockTabChangeEventHandler (DevComponents DotNetBar).
namespace DevComponents.DotNetBar
{
    public delegate void DockTabChangeEventHandler(object sender, DockTabChangeEventArgs e);
}
