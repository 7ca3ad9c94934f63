// Stand-in for DevComponents.DotNetBar.SuperGrid.SuperGridControl (DevComponents SuperGrid): a grid control. The stand-in
// shows its PrimaryGrid through a DataGridView: one column per GridColumn (text, number, check box, colour, button,
// drop-down list or image cells after the column's EditorType), rows from the panel's DataSource, edits written back to
// the bound items. GetCellValue lets a handler supply the shown values, RowMarkedDirty follows an edit or a button press,
// RowsSorting comes before a header click sorts the rows.
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar.SuperGrid.Style;

namespace DevComponents.DotNetBar.SuperGrid
{
    [ToolboxItem(true)]
    public class SuperGridControl : Control
    {
        private readonly DataGridView _view;
        private readonly GridPanel _primaryGrid;

        public event EventHandler<GridGetCellValueEventArgs> GetCellValue;
        public event EventHandler<GridEditEventArgs> RowMarkedDirty;
        public event EventHandler<GridCancelEventArgs> RowsSorting;
        public event EventHandler<GridEditEventArgs> CellValueChanged;

        public SuperGridControl()
        {
            _view = new DataGridView
            {
                Dock = DockStyle.Fill,
                AllowUserToAddRows = false,
                AllowUserToDeleteRows = false,
                BackgroundColor = SystemColors.Window,
                BorderStyle = BorderStyle.None,
                SelectionMode = DataGridViewSelectionMode.CellSelect,
                EditMode = DataGridViewEditMode.EditOnEnter,
            };
            _view.CellFormatting += HandleCellFormatting;
            _view.CellPainting += HandleCellPainting;
            _view.CellDoubleClick += HandleCellDoubleClick;
            _view.CellContentClick += HandleCellContentClick;
            _view.CellValueChanged += HandleCellValueChanged;
            _view.CurrentCellDirtyStateChanged += HandleCurrentCellDirtyStateChanged;
            _view.ColumnHeaderMouseClick += HandleColumnHeaderMouseClick;
            _view.DataError += (s, e) => e.ThrowException = false;
            Controls.Add(_view);
            _primaryGrid = new GridPanel { SuperGrid = this };
            ApplyPanelSettings();
        }

        public GridPanel PrimaryGrid => _primaryGrid;

        /// <summary>
        /// The key is only stored and nothing here reads it, whereas DotNetBar checks it for its
        /// licence.
        /// </summary>
        public string LicenseKey { get; set; }

        public DefaultVisualStyles DefaultVisualStyles { get; } = new DefaultVisualStyles();

        /// <summary>
        /// These colours are only kept and nothing here uses them, whereas SuperGrid uses them to
        /// colour the parts of a filter expression.
        /// </summary>
        public FilterExprColors FilterExprColors { get; } = new FilterExprColors();

        internal DataGridView View => _view;

        /// <summary>Applies DefaultVisualStyles and redraws.</summary>
        public override void Refresh()
        {
            ApplyStyles();
            base.Refresh();
        }

        #region Panel to DataGridView

        internal void ApplyPanel()
        {
            ApplyPanelSettings();
            _view.DataSource = _primaryGrid.DataSource;
            ApplyColumns();
        }

        internal void ApplyPanelSettings()
        {
            _view.RowHeadersVisible = _primaryGrid.ShowRowHeaders;
            _view.AutoGenerateColumns = _primaryGrid.AutoGenerateColumns;
            _view.ReadOnly = _primaryGrid.ReadOnly || !_primaryGrid.AllowEdit;
            switch (_primaryGrid.ColumnAutoSizeMode)
            {
                case ColumnAutoSizeMode.Fill:
                    _view.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
                    break;
                case ColumnAutoSizeMode.AllCells:
                    _view.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells;
                    break;
                case ColumnAutoSizeMode.DisplayedCells:
                    _view.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells;
                    break;
                case ColumnAutoSizeMode.ColumnHeader:
                    _view.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.ColumnHeader;
                    break;
                default:
                    _view.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None;
                    break;
            }
        }

        /// <summary>Rebuilds the DataGridView's columns from the panel's columns.</summary>
        internal void ApplyColumns()
        {
            if (!_primaryGrid.AutoGenerateColumns || _primaryGrid.Columns.Count > 0)
            {
                _view.Columns.Clear();
                foreach (GridColumn col in _primaryGrid.Columns)
                    _view.Columns.Add(CreateViewColumn(col));
            }
        }

        private static DataGridViewColumn CreateViewColumn(GridColumn col)
        {
            Type editor = col.EditorType ?? typeof(GridTextBoxXEditControl);
            DataGridViewColumn vc;
            if (typeof(GridCheckBoxEditControl).IsAssignableFrom(editor))
            {
                vc = new DataGridViewCheckBoxColumn();
            }
            else if (typeof(GridButtonXEditControl).IsAssignableFrom(editor))
            {
                vc = new DataGridViewButtonColumn();
            }
            else if (typeof(GridImageEditControl).IsAssignableFrom(editor))
            {
                vc = new DataGridViewImageColumn();
            }
            else if (typeof(GridComboBoxExEditControl).IsAssignableFrom(editor))
            {
                var combo = new DataGridViewComboBoxColumn { DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton, FlatStyle = FlatStyle.Flat };
                if (CreateEditor(col) is ComboBox box && box.DataSource is IEnumerable choices)
                    foreach (object choice in choices) combo.Items.Add(choice);
                vc = combo;
            }
            else
            {
                vc = new DataGridViewTextBoxColumn();
                // A colour column here is a read-only text column whose cells show a swatch and
                // open a ColorDialog on double-click, whereas DotNetBar's colour picker editor
                // edits the colour in the cell through a drop-down colour picker.
                if (typeof(GridColorPickerEditControl).IsAssignableFrom(editor)) vc.ReadOnly = true;
            }
            vc.Name = col.Name;
            vc.DataPropertyName = col.DataPropertyName;
            vc.HeaderText = col.HeaderText;
            vc.Width = Math.Max(col.Width, 5);
            vc.Visible = col.Visible;
            if (col.ReadOnly) vc.ReadOnly = true;
            vc.Tag = col;
            vc.SortMode = col.ColumnSortMode == ColumnSortMode.None || col.ColumnSortMode == ColumnSortMode.NotSortable
                ? DataGridViewColumnSortMode.NotSortable
                : DataGridViewColumnSortMode.Programmatic;
            vc.DefaultCellStyle.Alignment = ToViewAlignment(col.CellStyles.Default.Alignment);
            if (!col.CellStyles.Default.TextColor.IsEmpty) vc.DefaultCellStyle.ForeColor = col.CellStyles.Default.TextColor;
            if (col.CellStyles.Default.Background != null) vc.DefaultCellStyle.BackColor = col.CellStyles.Default.Background.Color1;
            return vc;
        }

        /// <summary>Makes the column's editor, handing EditorParams to its constructor.</summary>
        private static object CreateEditor(GridColumn col)
        {
            try
            {
                return col.EditorParams == null
                    ? Activator.CreateInstance(col.EditorType)
                    : Activator.CreateInstance(col.EditorType, col.EditorParams);
            }
            catch (MissingMethodException)
            {
                return null;
            }
        }

        private static DataGridViewContentAlignment ToViewAlignment(Alignment a)
        {
            switch (a)
            {
                case Alignment.TopLeft: return DataGridViewContentAlignment.TopLeft;
                case Alignment.TopCenter: return DataGridViewContentAlignment.TopCenter;
                case Alignment.TopRight: return DataGridViewContentAlignment.TopRight;
                case Alignment.MiddleCenter: return DataGridViewContentAlignment.MiddleCenter;
                case Alignment.MiddleRight: return DataGridViewContentAlignment.MiddleRight;
                case Alignment.BottomLeft: return DataGridViewContentAlignment.BottomLeft;
                case Alignment.BottomCenter: return DataGridViewContentAlignment.BottomCenter;
                case Alignment.BottomRight: return DataGridViewContentAlignment.BottomRight;
                case Alignment.MiddleLeft: return DataGridViewContentAlignment.MiddleLeft;
                default: return DataGridViewContentAlignment.NotSet;
            }
        }

        private void ApplyStyles()
        {
            DefaultVisualStyles s = DefaultVisualStyles;
            if (s.GridPanelStyle.Background != null) _view.BackgroundColor = s.GridPanelStyle.Background.Color1;
            ApplyStyle(_view.DefaultCellStyle, s.CellStyles.Default);
            ApplyStyle(_view.RowsDefaultCellStyle, s.RowStyles.Default);
            _view.EnableHeadersVisualStyles = false;
            ApplyStyle(_view.ColumnHeadersDefaultCellStyle, s.ColumnHeaderStyles.Default);
            ApplyStyle(_view.RowHeadersDefaultCellStyle, s.HeaderStyles.Default);
        }

        private static void ApplyStyle(DataGridViewCellStyle target, CellVisualStyle style)
        {
            if (style.Background != null) target.BackColor = style.Background.Color1;
            if (!style.TextColor.IsEmpty) target.ForeColor = style.TextColor;
            if (style.Font != null) target.Font = style.Font;
            if (style.Alignment != Alignment.NotSet) target.Alignment = ToViewAlignment(style.Alignment);
        }

        #endregion

        #region DataGridView events to grid events

        private GridColumn PanelColumn(int columnIndex) =>
            columnIndex >= 0 && columnIndex < _view.Columns.Count ? _view.Columns[columnIndex].Tag as GridColumn : null;

        private GridCell PanelCell(int rowIndex, int columnIndex) => _primaryGrid.GetCell(rowIndex, columnIndex);

        private void HandleCellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (e.RowIndex < 0 || GetCellValue == null) return;
            var args = new GridGetCellValueEventArgs(_primaryGrid, PanelCell(e.RowIndex, e.ColumnIndex), e.Value);
            GetCellValue(this, args);
            if (!Equals(args.Value, e.Value))
            {
                e.Value = args.Value;
                e.FormattingApplied = true;
            }
        }

        /// <summary>Colour cells show their colour as a swatch.</summary>
        private void HandleCellPainting(object sender, DataGridViewCellPaintingEventArgs e)
        {
            if (e.RowIndex < 0 || !IsColorColumn(e.ColumnIndex)) return;
            e.PaintBackground(e.ClipBounds, true);
            if (e.Value is Color color)
            {
                Rectangle r = Rectangle.Inflate(e.CellBounds, -4, -3);
                using (var brush = new SolidBrush(color)) e.Graphics.FillRectangle(brush, r);
                e.Graphics.DrawRectangle(Pens.Gray, r);
            }
            e.Handled = true;
        }

        private bool IsColorColumn(int columnIndex)
        {
            GridColumn col = PanelColumn(columnIndex);
            return col != null && col.EditorType != null && typeof(GridColorPickerEditControl).IsAssignableFrom(col.EditorType);
        }

        /// <summary>A colour cell opens a colour dialog; the chosen colour goes to the cell.</summary>
        private void HandleCellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex < 0 || !IsColorColumn(e.ColumnIndex)) return;
            GridColumn col = PanelColumn(e.ColumnIndex);
            if (col.ReadOnly || _primaryGrid.ReadOnly || !_primaryGrid.AllowEdit) return;
            DataGridViewCell cell = _view.Rows[e.RowIndex].Cells[e.ColumnIndex];
            using (var dialog = new ColorDialog())
            {
                if (cell.Value is Color current) dialog.Color = current;
                if (dialog.ShowDialog(FindForm()) == DialogResult.OK)
                    cell.Value = dialog.Color;
            }
        }

        private void HandleCellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex < 0 || !(_view.Columns[e.ColumnIndex] is DataGridViewButtonColumn)) return;
            RowMarkedDirty?.Invoke(this, new GridEditEventArgs(_primaryGrid, PanelCell(e.RowIndex, e.ColumnIndex), null));
            _view.Invalidate();
        }

        private void HandleCurrentCellDirtyStateChanged(object sender, EventArgs e)
        {
            // Check boxes and drop-down lists write their value at once rather than when the cell is left.
            if (_view.IsCurrentCellDirty && (_view.CurrentCell is DataGridViewCheckBoxCell || _view.CurrentCell is DataGridViewComboBoxCell))
                _view.CommitEdit(DataGridViewDataErrorContexts.Commit);
        }

        private void HandleCellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex < 0 || e.ColumnIndex < 0) return;
            var args = new GridEditEventArgs(_primaryGrid, PanelCell(e.RowIndex, e.ColumnIndex), null);
            CellValueChanged?.Invoke(this, args);
            RowMarkedDirty?.Invoke(this, args);
        }

        private void HandleColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            DataGridViewColumn vc = _view.Columns[e.ColumnIndex];
            GridColumn col = vc.Tag as GridColumn;
            if (col == null || vc.SortMode == DataGridViewColumnSortMode.NotSortable) return;
            _primaryGrid.SortColumns.Clear();
            _primaryGrid.SortColumns.Add(col);
            var args = new GridCancelEventArgs(_primaryGrid);
            RowsSorting?.Invoke(this, args);
            if (args.Cancel) return;
            if (_view.DataSource is IBindingList list && !list.SupportsSorting) return;
            ListSortDirection direction = _view.SortedColumn == vc && _view.SortOrder == SortOrder.Ascending
                ? ListSortDirection.Descending
                : ListSortDirection.Ascending;
            try
            {
                _view.Sort(vc, direction);
            }
            catch (InvalidOperationException)
            {
                // A bound list that cannot sort keeps its order.
            }
        }

        #endregion
    }
}
