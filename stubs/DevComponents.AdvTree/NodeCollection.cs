// Stand-in for DevComponents.AdvTree.NodeCollection (DevComponents AdvTree): the child nodes of a node or the root
// nodes of a tree. Adding a node takes it out of the node or tree it stood in before; a free-standing
// collection (new NodeCollection()) keeps listing it.
using System;
using System.Collections;
using System.Collections.Generic;

namespace DevComponents.AdvTree
{
    public class NodeCollection : CollectionBase
    {
        internal Node ParentNode { get; }
        internal AdvTree TreeOwner { get; }

        public NodeCollection()
        {
        }

        internal NodeCollection(Node parent)
        {
            ParentNode = parent;
        }

        internal NodeCollection(AdvTree tree)
        {
            TreeOwner = tree;
        }

        /// <summary>A collection that only lists nodes (a tree's SelectedNodes): it does not become their parent.</summary>
        internal NodeCollection(bool listOnly)
        {
            ListOnly = listOnly;
        }

        internal bool ListOnly { get; }

        public Node this[int index] => (Node)List[index];

        /// <summary>The first node whose Name is the given name, or Nothing.</summary>
        public Node this[string name]
        {
            get
            {
                foreach (Node n in List)
                    if (n.Name == name) return n;
                return null;
            }
        }

        public int Add(Node node)
        {
            return List.Add(node);
        }

        public void AddRange(Node[] nodes)
        {
            foreach (Node n in nodes) Add(n);
        }

        public void Insert(int index, Node node)
        {
            List.Insert(index, node);
        }

        public void Remove(Node node)
        {
            List.Remove(node);
        }

        public bool Contains(Node node) => List.Contains(node);

        public int IndexOf(Node node) => List.IndexOf(node);

        public void CopyTo(Node[] array, int index) => List.CopyTo(array, index);

        public Node[] ToArray()
        {
            var result = new Node[Count];
            List.CopyTo(result, 0);
            return result;
        }

        /// <summary>Sorts the nodes by text.</summary>
        public void Sort()
        {
            Sort(new NodeTextComparer());
        }

        /// <summary>Sorts the nodes with the given comparer (it receives two Node objects).</summary>
        public void Sort(IComparer comparer)
        {
            var items = new List<Node>();
            foreach (Node n in List) items.Add(n);
            var sorted = new List<Node>(items);
            // A stable sort, so that nodes that compare equal keep their order.
            var indexed = new List<KeyValuePair<int, Node>>();
            for (int i = 0; i < sorted.Count; i++) indexed.Add(new KeyValuePair<int, Node>(i, sorted[i]));
            indexed.Sort((a, b) =>
            {
                int c = comparer.Compare(a.Value, b.Value);
                return c != 0 ? c : a.Key.CompareTo(b.Key);
            });
            InnerList.Clear();
            foreach (var kv in indexed) InnerList.Add(kv.Value);
            NotifyChanged();
        }

        protected override void OnInsert(int index, object value)
        {
            if (!(value is Node))
                throw new ArgumentException("Only Node objects can stand in a NodeCollection.");
            Node node = (Node)value;
            if (ListOnly)
            {
                base.OnInsert(index, value);
                return;
            }
            if (node.OwnerCollection != null && node.OwnerCollection != this && (node.OwnerCollection.ParentNode != null || node.OwnerCollection.TreeOwner != null))
                node.OwnerCollection.Remove(node);
            base.OnInsert(index, value);
        }

        protected override void OnInsertComplete(int index, object value)
        {
            Node node = (Node)value;
            if (ListOnly) return;
            node.OwnerCollection = this;
            node.Parent = ParentNode;
            base.OnInsertComplete(index, value);
            Tree?.NodeInserted(node, ParentNode);
            NotifyChanged();
        }

        protected override void OnRemoveComplete(int index, object value)
        {
            Node node = (Node)value;
            if (ListOnly) return;
            AdvTree tree = Tree;
            node.OwnerCollection = null;
            node.Parent = null;
            base.OnRemoveComplete(index, value);
            if (tree != null) tree.NodeRemoved(node);
            NotifyChanged();
        }

        protected override void OnClear()
        {
            if (ListOnly) return;
            foreach (Node n in InnerList)
            {
                n.OwnerCollection = null;
                n.Parent = null;
            }
            base.OnClear();
        }

        protected override void OnClearComplete()
        {
            base.OnClearComplete();
            if (ListOnly) return;
            AdvTree tree = Tree;
            if (tree != null) tree.NodesCleared();
            NotifyChanged();
        }

        internal AdvTree Tree => TreeOwner ?? ParentNode?.TreeControl;

        private void NotifyChanged()
        {
            Tree?.InvalidateLayout();
        }

        private sealed class NodeTextComparer : IComparer
        {
            public int Compare(object x, object y) =>
                string.Compare(((Node)x).Text, ((Node)y).Text, StringComparison.CurrentCulture);
        }
    }
}
