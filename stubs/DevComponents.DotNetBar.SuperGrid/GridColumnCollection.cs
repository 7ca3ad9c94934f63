// Stand-in for DevComponents.DotNetBar.SuperGrid.GridColumnCollection (DevComponents SuperGrid): the columns of a panel,
// in the order they are shown.
using System.Collections.ObjectModel;

namespace DevComponents.DotNetBar.SuperGrid
{
    public class GridColumnCollection : Collection<GridColumn>
    {
        private readonly GridPanel _panel;

        public GridColumnCollection(GridPanel panel)
        {
            _panel = panel;
        }

        /// <summary>The column with the given name, or Nothing.</summary>
        public GridColumn this[string name]
        {
            get
            {
                foreach (GridColumn c in this)
                    if (c.Name == name) return c;
                return null;
            }
        }

        protected override void InsertItem(int index, GridColumn item)
        {
            item.GridPanel = _panel;
            base.InsertItem(index, item);
            _panel?.ColumnsChanged();
        }

        protected override void RemoveItem(int index)
        {
            this[index].GridPanel = null;
            base.RemoveItem(index);
            _panel?.ColumnsChanged();
        }

        protected override void ClearItems()
        {
            foreach (GridColumn c in this) c.GridPanel = null;
            base.ClearItems();
            _panel?.ColumnsChanged();
        }
    }
}
