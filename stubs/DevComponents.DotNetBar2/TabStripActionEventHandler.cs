// Stand-in for DevComponents.DotNetBar.TabStripActionEventHandler (DevComponents DotNetBar).
namespace DevComponents.DotNetBar
{
    public delegate void TabStripActionEventHandler(object sender, TabStripActionEventArgs e);
}
