// Stand-in for DevComponents.DotNetBar.SerializeItemEventHandler (DevComponents DotNetBar): DotNetBarManager's SerializeItem and
// DeserializeItem.
namespace DevComponents.DotNetBar
{
    public delegate void SerializeItemEventHandler(object sender, SerializeItemEventArgs e);
}
