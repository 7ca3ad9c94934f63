// Stand-in for DevComponents.AdvTree.Node (DevComponents AdvTree): one node of an AdvTree, with its cells (the first
// cell holds the node's own text, check state and image), child nodes, tag, data key, style and context menu.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace DevComponents.AdvTree
{
    [ToolboxItem(false), DesignTimeVisible(false)]
    public class Node : Component
    {
        private readonly NodeCollection _nodes;
        private readonly CellCollection _cells;
        private bool _expanded;
        private bool _visible = true;

        public Node()
        {
            _nodes = new NodeCollection(this);
            _cells = new CellCollection(this);
            _cells.Add(new Cell());
        }

        public Node(string text) : this()
        {
            Text = text;
        }

        public Node(string text, ElementStyle style) : this(text)
        {
            Style = style;
        }

        /// <summary>The child nodes.</summary>
        public NodeCollection Nodes => _nodes;

        /// <summary>The node's cells; Cells(0) is the node's own cell.</summary>
        public CellCollection Cells => _cells;

        internal Cell MainCell => _cells[0];

        public string Name { get; set; } = "";

        public string Text
        {
            get => MainCell.Text;
            set { MainCell.Text = value; Invalidate(); }
        }

        public object Tag { get; set; }

        /// <summary>Extra data that AdvTree's Save writes as text (a Type is written by its assembly-qualified name).</summary>
        public object DataKey { get; set; }

        /// <summary>DataKey as text: a Type gives its assembly-qualified name.</summary>
        public string DataKeyString
        {
            get
            {
                if (DataKey == null) return "";
                if (DataKey is Type t) return t.AssemblyQualifiedName;
                return DataKey.ToString();
            }
            set => DataKey = value;
        }

        public object ContextMenu { get; set; }

        public string Tooltip { get; set; }

        private ElementStyle _style;
        public ElementStyle Style { get => _style; set { _style = value; Invalidate(); } }
        public ElementStyle StyleSelected { get; set; }
        public ElementStyle StyleMouseOver { get; set; }

        public Image Image
        {
            get => MainCell.Images.Image;
            set { MainCell.Images.Image = value; Invalidate(); }
        }

        public Image ImageExpanded
        {
            get => MainCell.Images.ImageExpanded;
            set { MainCell.Images.ImageExpanded = value; Invalidate(); }
        }

        public int ImageIndex
        {
            get => MainCell.Images.ImageIndex;
            set { MainCell.Images.ImageIndex = value; Invalidate(); }
        }

        public bool CheckBoxVisible
        {
            get => MainCell.CheckBoxVisible;
            set { MainCell.CheckBoxVisible = value; Invalidate(); }
        }

        public bool Checked
        {
            get => MainCell.Checked;
            set => MainCell.Checked = value;
        }

        public CheckState CheckState
        {
            get => MainCell.CheckState;
            set => MainCell.CheckState = value;
        }

        public bool Enabled { get; set; } = true;
        public bool Editable { get; set; } = true;
        public bool Selectable { get; set; } = true;
        public bool DragDropEnabled { get; set; } = true;

        public eNodeExpandVisibility ExpandVisibility { get; set; } = eNodeExpandVisibility.Auto;

        public bool Visible
        {
            get => _visible;
            set { _visible = value; Invalidate(); }
        }

        public bool Expanded
        {
            get => _expanded;
            set
            {
                if (_expanded == value) return;
                if (value) Expand(); else Collapse();
            }
        }

        /// <summary>The parent node, or Nothing for a root node.</summary>
        public Node Parent { get; internal set; }

        /// <summary>The collection that holds this node (the parent's Nodes or the tree's Nodes).</summary>
        internal NodeCollection OwnerCollection { get; set; }

        /// <summary>The tree the node stands in.</summary>
        public AdvTree TreeControl
        {
            get
            {
                Node root = this;
                while (root.Parent != null) root = root.Parent;
                return root.OwnerCollection?.TreeOwner;
            }
        }

        public int Index => OwnerCollection == null ? -1 : OwnerCollection.IndexOf(this);

        public int Level => Parent == null ? 0 : Parent.Level + 1;

        public bool HasChildNodes => _nodes.Count > 0;

        public bool IsSelected => TreeControl != null && TreeControl.SelectedNode == this;

        /// <summary>The node's path of texts from the root, joined by the tree's PathSeparator.</summary>
        public string FullPath
        {
            get
            {
                string sep = TreeControl?.PathSeparator ?? "\\";
                return Parent == null ? Text : Parent.FullPath + sep + Text;
            }
        }

        public void Expand()
        {
            AdvTree tree = TreeControl;
            var args = new AdvTreeNodeCancelEventArgs(eTreeAction.Expand, this);
            tree?.OnBeforeExpand(args);
            if (args.Cancel) return;
            _expanded = true;
            tree?.OnAfterExpand(new AdvTreeNodeEventArgs(eTreeAction.Expand, this));
            Invalidate();
        }

        internal void SetExpandedSilently(bool value)
        {
            _expanded = value;
        }

        public void ExpandAll()
        {
            Expand();
            foreach (Node child in _nodes) child.ExpandAll();
        }

        public void Collapse()
        {
            AdvTree tree = TreeControl;
            var args = new AdvTreeNodeCancelEventArgs(eTreeAction.Collapse, this);
            tree?.OnBeforeCollapse(args);
            if (args.Cancel) return;
            _expanded = false;
            tree?.OnAfterCollapse(new AdvTreeNodeEventArgs(eTreeAction.Collapse, this));
            Invalidate();
        }

        public void CollapseAll()
        {
            foreach (Node child in _nodes) child.CollapseAll();
            Collapse();
        }

        public void Toggle()
        {
            if (_expanded) Collapse(); else Expand();
        }

        /// <summary>Takes the node out of its collection.</summary>
        public void Remove()
        {
            OwnerCollection?.Remove(this);
        }

        public void EnsureVisible()
        {
            for (Node p = Parent; p != null; p = p.Parent)
                if (!p.Expanded) p.Expand();
            TreeControl?.Invalidate();
        }

        public void SetChecked(bool value, eTreeAction action)
        {
            MainCell.SetChecked(value, action);
        }

        /// <summary>Selects the node in its tree and starts in-place editing of its text.</summary>
        public void BeginEdit()
        {
            AdvTree tree = TreeControl;
            if (tree == null) return;
            tree.SelectedNode = this;
            tree.BeginCellEdit(MainCell);
        }

        /// <summary>A copy of the node with its cells, data, styles and a copy of every child node.</summary>
        public Node DeepCopy()
        {
            Node copy = Copy();
            foreach (Node child in _nodes) copy.Nodes.Add(child.DeepCopy());
            return copy;
        }

        /// <summary>A copy of the node with its cells, data and styles, without child nodes.</summary>
        public Node Copy()
        {
            var copy = new Node();
            copy.Cells.Clear();
            foreach (Cell c in _cells) copy.Cells.Add(c.Copy());
            copy.Name = Name;
            copy.Tag = Tag;
            copy.DataKey = DataKey;
            copy.ContextMenu = ContextMenu;
            copy.Tooltip = Tooltip;
            copy.Style = Style;
            copy.StyleSelected = StyleSelected;
            copy.StyleMouseOver = StyleMouseOver;
            copy.Enabled = Enabled;
            copy.Editable = Editable;
            copy.Selectable = Selectable;
            copy.DragDropEnabled = DragDropEnabled;
            copy.ExpandVisibility = ExpandVisibility;
            copy._visible = _visible;
            copy._expanded = _expanded;
            return copy;
        }

        internal void Invalidate()
        {
            TreeControl?.InvalidateLayout();
        }

        public override string ToString() => Text;
    }
}
