// Stand-in for DevComponents.DotNetBar.Controls.BeforeCellPaintEventArgs (DevComponents DotNetBar): the cell a column is about
// to paint.
using System;

namespace DevComponents.DotNetBar.Controls
{
    public class BeforeCellPaintEventArgs : EventArgs
    {
        public BeforeCellPaintEventArgs(int rowIndex, int columnIndex)
        {
            RowIndex = rowIndex;
            ColumnIndex = columnIndex;
        }

        public int RowIndex { get; }
        public int ColumnIndex { get; }
    }
}
