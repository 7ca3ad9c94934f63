// Stand-in for DevComponents.DotNetBar.SuperGrid.GridPanel (DevComponents SuperGrid): the rows and columns of a grid
// (SuperGridControl.PrimaryGrid): its data source, columns, selection and sort columns. The stand-in shows it through the
// DataGridView inside its SuperGridControl.
using System.Collections.Generic;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.SuperGrid
{
    public class GridPanel
    {
        private object _dataSource;
        private bool _showRowHeaders = true;
        private bool _autoGenerateColumns = true;
        private bool _allowEdit = true;
        private bool _readOnly;
        private ColumnAutoSizeMode _columnAutoSizeMode = ColumnAutoSizeMode.None;

        public GridPanel()
        {
            Columns = new GridColumnCollection(this);
        }

        internal SuperGridControl SuperGrid { get; set; }

        public string Name { get; set; } = "";

        public GridColumnCollection Columns { get; }

        /// <summary>The columns the rows were last sorted by, first column first.</summary>
        public List<GridColumn> SortColumns { get; } = new List<GridColumn>();

        public int DefaultRowHeight { get; set; }

        public object DataSource
        {
            get => _dataSource;
            set { _dataSource = value; SuperGrid?.ApplyPanel(); }
        }

        public bool ShowRowHeaders
        {
            get => _showRowHeaders;
            set { _showRowHeaders = value; SuperGrid?.ApplyPanelSettings(); }
        }

        public bool AutoGenerateColumns
        {
            get => _autoGenerateColumns;
            set { _autoGenerateColumns = value; SuperGrid?.ApplyPanelSettings(); }
        }

        public bool AllowEdit
        {
            get => _allowEdit;
            set { _allowEdit = value; SuperGrid?.ApplyPanelSettings(); }
        }

        public bool ReadOnly
        {
            get => _readOnly;
            set { _readOnly = value; SuperGrid?.ApplyPanelSettings(); }
        }

        public ColumnAutoSizeMode ColumnAutoSizeMode
        {
            get => _columnAutoSizeMode;
            set { _columnAutoSizeMode = value; SuperGrid?.ApplyPanelSettings(); }
        }

        private DataGridView View => SuperGrid?.View;

        /// <summary>The number of rows shown.</summary>
        public int RowCount => View?.Rows.Count ?? 0;

        /// <summary>
        /// Each get builds new GridRow objects for the rows the DataGridView shows, so adding to or
        /// removing from the returned list changes no row. This is unlike SuperGrid, whose Rows
        /// collection keeps the rows added to it.
        /// </summary>
        public List<GridRow> Rows
        {
            get
            {
                var rows = new List<GridRow>();
                for (int i = 0; i < RowCount; i++) rows.Add(new GridRow(this, i));
                return rows;
            }
        }

        public int SelectedRowCount => View?.SelectedRows.Count ?? 0;

        public int SelectedCellCount => View?.SelectedCells.Count ?? 0;

        public List<GridRow> SelectedRows
        {
            get
            {
                var rows = new List<GridRow>();
                if (View != null)
                    foreach (DataGridViewRow r in View.SelectedRows) rows.Add(new GridRow(this, r.Index));
                return rows;
            }
        }

        public List<GridCell> SelectedCells
        {
            get
            {
                var cells = new List<GridCell>();
                if (View != null)
                    foreach (DataGridViewCell c in View.SelectedCells) cells.Add(new GridCell(new GridRow(this, c.RowIndex), c.ColumnIndex));
                return cells;
            }
        }

        public GridCell GetCell(int rowIndex, int columnIndex) => new GridCell(new GridRow(this, rowIndex), columnIndex);

        internal object GetDataItem(int rowIndex)
        {
            if (View == null || rowIndex < 0 || rowIndex >= View.Rows.Count) return null;
            return View.Rows[rowIndex].DataBoundItem;
        }

        internal object GetCellValue(GridCell cell)
        {
            if (View == null || cell.RowIndex < 0 || cell.RowIndex >= View.Rows.Count || cell.ColumnIndex >= View.Columns.Count) return null;
            return View.Rows[cell.RowIndex].Cells[cell.ColumnIndex].Value;
        }

        internal void SetCellValue(GridCell cell, object value)
        {
            if (View == null || cell.RowIndex < 0 || cell.RowIndex >= View.Rows.Count || cell.ColumnIndex >= View.Columns.Count) return;
            View.Rows[cell.RowIndex].Cells[cell.ColumnIndex].Value = value;
        }

        internal void ColumnsChanged() => SuperGrid?.ApplyColumns();

        internal void InvalidateGrid() => View?.Invalidate();
    }
}
