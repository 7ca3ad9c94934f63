// Stand-in for DevComponents.DotNetBar.CancelIntValueEventHandler (DevComponents DotNetBar).
namespace DevComponents.DotNetBar
{
    public delegate void CancelIntValueEventHandler(object sender, CancelIntValueEventArgs e);
}
