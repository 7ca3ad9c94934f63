// Stand-in for DevComponents.DotNetBar.Metro.MetroForm (DevComponents DotNetBar Metro): the base of the program's dialogs, a
// plain System.Windows.Forms.Form.
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Metro
{
    public class MetroForm : Form
    {
    }
}
