// Stand-in for DevComponents.DotNetBar.eEventSource (DevComponents DotNetBar): what caused an item's change.
namespace DevComponents.DotNetBar
{
    public enum eEventSource
    {
        Code,
        Mouse,
        Keyboard
    }
}
