// Stand-in for DevComponents.DotNetBar.CheckBoxChangeEventHandler (DevComponents DotNetBar).
namespace DevComponents.DotNetBar
{
    public delegate void CheckBoxChangeEventHandler(object sender, CheckBoxChangeEventArgs e);
}
