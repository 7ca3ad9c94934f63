// Stand-in for DevComponents.DotNetBar.Controls.DataGridViewCheckBoxXColumn (DevComponents DotNetBar): a check box column whose
// cells raise the column's BeforeCellPaint with the column's CheckState set to the cell's state, then draw the check box with
// the column's Text in its TextColor beside it.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class DataGridViewCheckBoxXColumn : DataGridViewCheckBoxColumn
    {
        public DataGridViewCheckBoxXColumn()
        {
            CellTemplate = new DataGridViewCheckBoxXCell();
        }

        public event BeforeCellPaintEventHandler BeforeCellPaint;

        public CheckState CheckState { get; set; }
        public bool Checked { get => CheckState == CheckState.Checked; set => CheckState = value ? CheckState.Checked : CheckState.Unchecked; }
        public string Text { get; set; } = "";
        public Color TextColor { get; set; } = Color.Empty;
        public eCheckBoxPosition CheckBoxPosition { get; set; }

        internal void OnBeforeCellPaint(int rowIndex, int columnIndex) =>
            BeforeCellPaint?.Invoke(this, new BeforeCellPaintEventArgs(rowIndex, columnIndex));

        public override object Clone()
        {
            var c = (DataGridViewCheckBoxXColumn)base.Clone();
            c.Text = Text;
            c.TextColor = TextColor;
            return c;
        }
    }
}
