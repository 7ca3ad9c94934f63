// Stand-in for DevComponents.DotNetBar.SuperGrid.GridRow (DevComponents SuperGrid): a row of a grid panel and the item of
// the data source it shows.
using System.Collections.Generic;

namespace DevComponents.DotNetBar.SuperGrid
{
    public class GridRow
    {
        internal GridRow(GridPanel panel, int index)
        {
            GridPanel = panel;
            Index = index;
        }

        public GridPanel GridPanel { get; }

        /// <summary>The row's position in the panel.</summary>
        public int Index { get; }
        public int RowIndex => Index;

        /// <summary>The bound item the row shows.</summary>
        public object DataItem => GridPanel.GetDataItem(Index);

        /// <summary>The row's cells, one per column.</summary>
        public List<GridCell> Cells
        {
            get
            {
                var cells = new List<GridCell>();
                for (int i = 0; i < GridPanel.Columns.Count; i++) cells.Add(new GridCell(this, i));
                return cells;
            }
        }

        public override bool Equals(object obj) => obj is GridRow r && r.GridPanel == GridPanel && r.Index == Index;

        public override int GetHashCode() => Index;
    }
}
