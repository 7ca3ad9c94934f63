// Stand-in for DevComponents.DotNetBar.Controls.DataGridViewX (DevComponents DotNetBar): a System.Windows.Forms.DataGridView
// with the DotNetBar extras the callers set.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class DataGridViewX : DataGridView
    {
        public DataGridViewX() { }

        public DataGridViewX(System.ComponentModel.IContainer container) { container?.Add(this); }

    }
}
