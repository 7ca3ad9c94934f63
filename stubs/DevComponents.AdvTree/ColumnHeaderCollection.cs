// Stand-in for DevComponents.AdvTree.ColumnHeaderCollection (DevComponents AdvTree): the columns of a tree.
using System.Collections;

namespace DevComponents.AdvTree
{
    public class ColumnHeaderCollection : CollectionBase
    {
        public ColumnHeader this[int index] => (ColumnHeader)List[index];

        public int Add(ColumnHeader column) => List.Add(column);

        public void AddRange(ColumnHeader[] columns)
        {
            foreach (ColumnHeader c in columns) Add(c);
        }

        public void Remove(ColumnHeader column) => List.Remove(column);

        public int IndexOf(ColumnHeader column) => List.IndexOf(column);
    }
}
