// Stand-in for DevComponents.DotNetBar.SuperGrid.GridCell (DevComponents SuperGrid): one cell: its row, column and value.
// Setting Value writes it to the bound item's property (DataPropertyName) and shows it.
using System.Drawing;

namespace DevComponents.DotNetBar.SuperGrid
{
    public class GridCell
    {
        internal GridCell(GridRow row, int columnIndex)
        {
            GridRow = row;
            ColumnIndex = columnIndex;
        }

        public GridRow GridRow { get; }
        public int ColumnIndex { get; }
        public int RowIndex => GridRow.Index;
        public GridPanel GridPanel => GridRow.GridPanel;

        public GridColumn GridColumn =>
            ColumnIndex >= 0 && ColumnIndex < GridRow.GridPanel.Columns.Count ? GridRow.GridPanel.Columns[ColumnIndex] : null;

        public bool ReadOnly => GridColumn == null || GridColumn.ReadOnly || GridPanel.ReadOnly;

        public object Value
        {
            get => GridPanel.GetCellValue(this);
            set => GridPanel.SetCellValue(this, value);
        }

        /// <summary>Called by an editor when its value changed: the editor's value goes to the cell.</summary>
        public void EditorValueChanged(IGridCellEditControl editor)
        {
            if (editor != null && editor.EditorValueChanged) Value = editor.EditorValue;
            GridPanel.InvalidateGrid();
        }

        /// <summary>Marks the editor's value as changed, so that it is written to the cell.</summary>
        public void SetEditorDirty(IGridCellEditControl editor)
        {
            GridPanel.InvalidateGrid();
        }

        /// <summary>Draws the editor's formatted value into the cell.</summary>
        public void CellRender(IGridCellEditControl editor, Graphics g)
        {
            string text = editor?.EditorFormattedValue ?? Value?.ToString() ?? "";
            using (var brush = new SolidBrush(SystemColors.ControlText))
                g.DrawString(text, SystemFonts.DefaultFont, brush, 2, 2);
        }

        public override bool Equals(object obj) => obj is GridCell c && c.GridRow.Equals(GridRow) && c.ColumnIndex == ColumnIndex;

        public override int GetHashCode() => GridRow.GetHashCode() * 31 + ColumnIndex;
    }
}
