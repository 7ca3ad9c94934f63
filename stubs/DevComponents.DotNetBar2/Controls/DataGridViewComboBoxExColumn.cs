// Stand-in for DevComponents.DotNetBar.Controls.DataGridViewComboBoxExColumn (DevComponents DotNetBar): a drop-down list column.
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class DataGridViewComboBoxExColumn : DataGridViewComboBoxColumn
    {
        /// <summary>
        /// These settings are only stored here; the cells stay plain Windows Forms combo box cells.
        /// </summary>
        public ComboBoxStyle DropDownStyle { get; set; }
        public int ItemHeight { get; set; }
        public bool FormattingEnabled { get; set; }
        public int DropDownHeight { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public bool DisplayControlForCurrentCellOnly { get; set; } = true;
    }
}
