// Stand-in for DevComponents.DotNetBar.Controls.DataGridViewLabelXColumn (DevComponents DotNetBar): a read-only text column.
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class DataGridViewLabelXColumn : DataGridViewTextBoxColumn
    {
        public DataGridViewLabelXColumn()
        {
            ReadOnly = true;
        }

        public bool WordWrap { get; set; }
    }
}
