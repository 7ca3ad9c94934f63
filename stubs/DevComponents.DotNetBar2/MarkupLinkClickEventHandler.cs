// Stand-in for DevComponents.DotNetBar.MarkupLinkClickEventHandler (DevComponents DotNetBar).
namespace DevComponents.DotNetBar
{
    public delegate void MarkupLinkClickEventHandler(object sender, MarkupLinkClickEventArgs e);
}
