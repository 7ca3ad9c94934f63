// Stand-in for DevComponents.DotNetBar.Controls.BeforeCellPaintEventHandler (DevComponents DotNetBar).
namespace DevComponents.DotNetBar.Controls
{
    public delegate void BeforeCellPaintEventHandler(object sender, BeforeCellPaintEventArgs e);
}
