// Stand-in for DevComponents.DotNetBar.SuperGrid.GridColumn (DevComponents SuperGrid): a column of a grid panel: the
// bound property, header, width, editor type (and the arguments its constructor takes), sorting and cell styles.
using System;
using DevComponents.DotNetBar.SuperGrid.Style;

namespace DevComponents.DotNetBar.SuperGrid
{
    public class GridColumn
    {
        private string _headerText = "";
        private int _width = 100;
        private bool _readOnly;
        private bool _visible = true;

        public GridColumn()
        {
        }

        public GridColumn(string name)
        {
            Name = name;
        }

        public string Name { get; set; } = "";
        public string DataPropertyName { get; set; } = "";
        public object DefaultNewRowCellValue { get; set; }
        public Type EditorType { get; set; } = typeof(GridTextBoxXEditControl);
        public object[] EditorParams { get; set; }
        public ColumnSortMode ColumnSortMode { get; set; } = ColumnSortMode.Single;
        public ColumnAutoSizeMode AutoSizeMode { get; set; } = ColumnAutoSizeMode.NotSet;
        public VisualStyles<CellVisualStyle> CellStyles { get; } = new VisualStyles<CellVisualStyle>();

        public string HeaderText
        {
            get => _headerText;
            set { _headerText = value ?? ""; Changed(); }
        }

        public int Width
        {
            get => _width;
            set { _width = value; Changed(); }
        }

        public bool ReadOnly
        {
            get => _readOnly;
            set { _readOnly = value; Changed(); }
        }

        public bool Visible
        {
            get => _visible;
            set { _visible = value; Changed(); }
        }

        /// <summary>The panel the column stands in.</summary>
        public GridPanel GridPanel { get; internal set; }

        /// <summary>The column's position in its panel's Columns.</summary>
        public int ColumnIndex => GridPanel == null ? -1 : GridPanel.Columns.IndexOf(this);

        private void Changed() => GridPanel?.ColumnsChanged();
    }
}
