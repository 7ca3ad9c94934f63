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

        /// <summary>
        /// Only the user adds rows through the grid's blank last row. Mono also raises this when code adds an item to the
        /// bound list, and its base then adds a second item and fails; an add while the grid has no focus is the code's.
        /// </summary>
        protected override void OnUserAddedRow(DataGridViewRowEventArgs e)
        {
            if (!ContainsFocus) return;
            base.OnUserAddedRow(e);
        }

    }
}
