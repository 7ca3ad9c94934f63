// Stand-in for DevComponents.DotNetBar.RibbonForm (DevComponents DotNetBar): the main window's base, a plain Form.
namespace DevComponents.DotNetBar
{
    public class RibbonForm : Metro.MetroForm
    {
    }
}
