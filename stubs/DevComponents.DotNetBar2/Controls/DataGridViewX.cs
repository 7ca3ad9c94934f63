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

        public bool HighlightSelectedColumnHeaders { get; set; }
        public bool SelectAllSignVisible { get; set; }
        public bool PaintEnhancedSelection { get; set; }
        public bool UseCustomBackgroundColor { get; set; }
        public bool EnableCellMerging { get; set; }
        public Color HighlightedRowBackColor { get; set; }
    }
}
