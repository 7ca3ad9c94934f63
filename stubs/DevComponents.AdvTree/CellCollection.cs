// Stand-in for DevComponents.AdvTree.CellCollection (DevComponents AdvTree): the cells of a node.
using System.Collections;

namespace DevComponents.AdvTree
{
    public class CellCollection : CollectionBase
    {
        private readonly Node _owner;

        public CellCollection(Node owner)
        {
            _owner = owner;
        }

        public Cell this[int index] => (Cell)List[index];

        public int Add(Cell cell) => List.Add(cell);

        public void AddRange(Cell[] cells)
        {
            foreach (Cell c in cells) Add(c);
        }

        public void Insert(int index, Cell cell) => List.Insert(index, cell);

        public void Remove(Cell cell) => List.Remove(cell);

        public bool Contains(Cell cell) => List.Contains(cell);

        public int IndexOf(Cell cell) => List.IndexOf(cell);

        protected override void OnInsertComplete(int index, object value)
        {
            ((Cell)value).Parent = _owner;
            base.OnInsertComplete(index, value);
            _owner?.Invalidate();
        }

        protected override void OnRemoveComplete(int index, object value)
        {
            ((Cell)value).Parent = null;
            base.OnRemoveComplete(index, value);
            _owner?.Invalidate();
        }
    }
}
