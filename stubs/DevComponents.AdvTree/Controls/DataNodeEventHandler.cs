// Stand-in for DevComponents.DotNetBar.Controls.DataNodeEventHandler (DevComponents AdvTree): the handler of DataNodeCreated.
namespace DevComponents.DotNetBar.Controls
{
    public delegate void DataNodeEventHandler(object sender, DataNodeEventArgs e);
}
