// Stand-in for DevComponents.DotNetBar.Controls.DataGridViewCheckBoxXCell (DevComponents DotNetBar): see DataGridViewCheckBoxXColumn.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class DataGridViewCheckBoxXCell : DataGridViewCheckBoxCell
    {
        protected override void Paint(Graphics graphics, Rectangle clipBounds, Rectangle cellBounds, int rowIndex,
            DataGridViewElementStates elementState, object value, object formattedValue, string errorText,
            DataGridViewCellStyle cellStyle, DataGridViewAdvancedBorderStyle advancedBorderStyle, DataGridViewPaintParts paintParts)
        {
            if (OwningColumn is DataGridViewCheckBoxXColumn col)
            {
                col.CheckState = formattedValue is CheckState cs ? cs
                    : formattedValue is bool b ? (b ? CheckState.Checked : CheckState.Unchecked) : CheckState.Indeterminate;
                col.OnBeforeCellPaint(rowIndex, ColumnIndex);
                if (!string.IsNullOrEmpty(col.Text))
                {
                    base.Paint(graphics, clipBounds, cellBounds, rowIndex, elementState, value, formattedValue, errorText,
                        cellStyle, advancedBorderStyle, paintParts & ~DataGridViewPaintParts.ContentForeground);
                    // The box is always drawn at the left of the cell, because this stub never
                    // reads the column's CheckBoxPosition, unlike DotNetBar, which places the box
                    // by it.
                    var box = new Rectangle(cellBounds.X + 4, cellBounds.Y + (cellBounds.Height - 13) / 2, 13, 13);
                    ButtonState st = col.CheckState == CheckState.Checked ? ButtonState.Checked
                        : col.CheckState == CheckState.Indeterminate ? ButtonState.Inactive : ButtonState.Normal;
                    ControlPaint.DrawCheckBox(graphics, box, st | ButtonState.Flat);
                    var tr = new Rectangle(box.Right + 4, cellBounds.Y, cellBounds.Width - box.Width - 10, cellBounds.Height);
                    TextRenderer.DrawText(graphics, col.Text, cellStyle.Font, tr,
                        col.TextColor.IsEmpty ? cellStyle.ForeColor : col.TextColor, TextFormatFlags.VerticalCenter | TextFormatFlags.Left);
                    return;
                }
            }
            base.Paint(graphics, clipBounds, cellBounds, rowIndex, elementState, value, formattedValue, errorText,
                cellStyle, advancedBorderStyle, paintParts);
        }
    }
}
