// Stand-in for DevComponents.AdvTree.AdvTree (DevComponents AdvTree): a tree control drawn by itself. It shows its nodes
// (expand buttons, check boxes, images, cell texts), selects and expands them with mouse and keys, edits cell texts in
// place, moves nodes by drag and drop, binds to a DataSource, and saves and loads its nodes as XML of its own form:
// <AdvTree><Node Text=".." ...><Cell .../>..<Custom>..</Custom><Nodes>..</Nodes></Node></AdvTree>.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;

namespace DevComponents.AdvTree
{
    [ToolboxItem(true)]
    public class AdvTree : ScrollableControl, ISupportInitialize
    {
        private const int Indent = 16;
        private readonly NodeCollection _nodes;
        private readonly NodeCollection _selectedNodes = new NodeCollection(true);
        private readonly List<Node> _rows = new List<Node>();
        private readonly ElementStyleCollection _styles = new ElementStyleCollection();
        private readonly ColumnHeaderCollection _columns = new ColumnHeaderCollection();
        private int _updateCount;
        private TextBox _editor;
        private Cell _editCell;
        private Point _mouseDownPoint;
        private Node _mouseDownNode;
        private Node _dragNode;
        private object _dataSource;
        private string _displayMembers = "";

        public event AdvTreeNodeEventHandler AfterNodeSelect;
        public event AdvTreeNodeCancelEventHandler BeforeNodeSelect;
        public event EventHandler SelectionChanged;
        public event AdvTreeNodeCancelEventHandler BeforeExpand;
        public event AdvTreeNodeEventHandler AfterExpand;
        public event AdvTreeNodeCancelEventHandler BeforeCollapse;
        public event AdvTreeNodeEventHandler AfterCollapse;
        public event AdvTreeCellBeforeCheckEventHandler BeforeCheck;
        public event AdvTreeCellEventHandler AfterCheck;
        public event TreeNodeMouseEventHandler NodeClick;
        public event TreeNodeMouseEventHandler NodeDoubleClick;
        public event TreeNodeMouseEventHandler NodeMouseDown;
        public event TreeNodeMouseEventHandler NodeMouseUp;
        public event CellEditEventHandler BeforeCellEdit;
        public event CellEditEventHandler CellEditEnding;
        public event CellEditEventHandler AfterCellEdit;
        public event CellEditEventHandler AfterCellEditComplete;
        public event TreeDragFeedbackEventHandler NodeDragFeedback;
        public event TreeDragDropEventHandler BeforeNodeDrop;
        public event TreeDragDropEventHandler AfterNodeDrop;
        public event TreeNodeCollectionEventHandler AfterNodeInsert;
        public event TreeNodeCollectionEventHandler AfterNodeRemove;
        public event SerializeNodeEventHandler SerializeNode;
        public event SerializeNodeEventHandler DeserializeNode;
        public event DataNodeEventHandler DataNodeCreated;

        public AdvTree()
        {
            _nodes = new NodeCollection(this);
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw |
                     ControlStyles.UserPaint | ControlStyles.Selectable, true);
            BackColor = SystemColors.Window;
            AutoScroll = true;
            BackgroundStyle = new ElementStyle();
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public NodeCollection Nodes => _nodes;

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ColumnHeaderCollection Columns => _columns;

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyleCollection Styles => _styles;

        public ElementStyle BackgroundStyle { get; }
        public ElementStyle NodeStyle { get; set; }
        /// <summary>
        /// Only stored in this stub and never drawn, so no lines join parents to children, unlike
        /// AdvTree, which draws connector lines between nodes as this property sets them.
        /// </summary>
        public NodeConnector NodesConnector { get; set; }
        public string LicenseKey { get; set; }
        public string PathSeparator { get; set; } = "\\";
        public eView View { get; set; } = eView.Tree;
        public Size TileSize { get; set; } = new Size(200, 40);
        public eExpandButtonType ExpandButtonType { get; set; } = eExpandButtonType.Rectangle;
        public int ExpandWidth { get; set; } = 12;
        /// <summary>
        /// Never read in this stub, which draws no column header row at all, unlike AdvTree, which
        /// shows headers for its Columns when this is true.
        /// </summary>
        public bool ColumnsVisible { get; set; } = true;
        /// <summary>
        /// Never read in this stub, which draws no grid lines between columns, unlike AdvTree,
        /// which draws them for the defined Columns when this is true.
        /// </summary>
        public bool GridColumnLines { get; set; } = true;
        public bool DragDropEnabled { get; set; } = true;
        public bool DragDropNodeCopyEnabled { get; set; } = true;
        public bool MultiSelect { get; set; }
        public eMultiSelectRule MultiSelectRule { get; set; }
        public bool CellEdit { get; set; }
        /// <summary>
        /// Only stored in this stub: nothing tracks the node under the mouse, unlike AdvTree, which
        /// highlights that node when hot tracking is on.
        /// </summary>
        public bool HotTracking { get; set; }
        public bool ExpandButtonVisible { get; set; } = true;
        public bool AutoExpandOnClick { get; set; }
        public eScrollBarAppearance ScrollBarAppearance { get; set; }

        /// <summary>The selected node; setting it raises BeforeNodeSelect, AfterNodeSelect and SelectionChanged.</summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Node SelectedNode
        {
            get => _selectedNodes.Count > 0 ? _selectedNodes[0] : null;
            set => SelectNode(value, eTreeAction.Code);
        }

        [Browsable(false)]
        public NodeCollection SelectedNodes => _selectedNodes;

        [Browsable(false)]
        public int SelectedIndex
        {
            get => SelectedNode == null ? -1 : SelectedNode.Index;
            set => SelectedNode = value >= 0 && value < _nodes.Count ? _nodes[value] : null;
        }

        #region Data binding

        /// <summary>A list (or IListSource) whose items each become a root node; the cells show DisplayMembers.</summary>
        [AttributeProvider(typeof(IListSource)), DefaultValue(null)]
        public object DataSource
        {
            get => _dataSource;
            set
            {
                if (_dataSource is IBindingList oldList) oldList.ListChanged -= HandleDataSourceListChanged;
                _dataSource = value;
                if (_dataSource is IBindingList newList) newList.ListChanged += HandleDataSourceListChanged;
                BuildDataNodes();
            }
        }

        /// <summary>The comma-separated property names of the bound items that fill a node's cells.</summary>
        public string DisplayMembers
        {
            get => _displayMembers;
            set
            {
                _displayMembers = value ?? "";
                string[] members = _displayMembers.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                for (int i = _columns.Count; i < members.Length; i++)
                    _columns.Add(new ColumnHeader(members[i].Trim()) { DataFieldName = members[i].Trim() });
                BuildDataNodes();
            }
        }

        private void HandleDataSourceListChanged(object sender, ListChangedEventArgs e)
        {
            if (e.ListChangedType == ListChangedType.ItemChanged)
            {
                UpdateDataNodeTexts();
                return;
            }
            BuildDataNodes();
        }

        private IList DataList
        {
            get
            {
                if (_dataSource is IListSource source) return source.GetList();
                return _dataSource as IList;
            }
        }

        private void BuildDataNodes()
        {
            IList list = DataList;
            if (list == null) return;
            BeginUpdate();
            try
            {
                _nodes.Clear();
                foreach (object item in list)
                {
                    var node = new Node();
                    node.DataKey = item;
                    FillDataCells(node, item);
                    _nodes.Add(node);
                    OnDataNodeCreated(new DataNodeEventArgs(node, item));
                }
            }
            finally
            {
                EndUpdate();
            }
        }

        private void UpdateDataNodeTexts()
        {
            foreach (Node node in _nodes)
                if (node.DataKey != null) FillDataCells(node, node.DataKey);
            InvalidateLayout();
        }

        private void FillDataCells(Node node, object item)
        {
            string[] members = _displayMembers.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            if (members.Length == 0)
            {
                node.Text = item?.ToString() ?? "";
                return;
            }
            PropertyDescriptorCollection props = TypeDescriptor.GetProperties(item);
            for (int i = 0; i < members.Length; i++)
            {
                PropertyDescriptor pd = props.Find(members[i].Trim(), true);
                string text = pd?.GetValue(item)?.ToString() ?? "";
                if (i < node.Cells.Count) node.Cells[i].Text = text;
                else node.Cells.Add(new Cell(text));
            }
        }

        #endregion

        #region Updating, finding, expanding

        public void BeginInit() => BeginUpdate();

        public void EndInit() => EndUpdate();

        public void BeginUpdate() => _updateCount++;

        public void EndUpdate()
        {
            if (_updateCount > 0) _updateCount--;
            if (_updateCount == 0) InvalidateLayout();
        }

        public void RecalcLayout() => InvalidateLayout();

        public void ExpandAll()
        {
            foreach (Node n in _nodes) n.ExpandAll();
        }

        public void CollapseAll()
        {
            foreach (Node n in _nodes) n.CollapseAll();
        }

        /// <summary>The node whose row is at the given client point, or Nothing.</summary>
        public Node GetNodeAt(Point p) => GetNodeAt(p.X, p.Y);

        public Node GetNodeAt(int x, int y)
        {
            int row = (y - AutoScrollPosition.Y) / RowHeight;
            return row >= 0 && row < _rows.Count ? _rows[row] : null;
        }

        internal void NodeRemoved(Node node)
        {
            if (IsInside(SelectedNode, node)) SelectNode(null, eTreeAction.Code);
            for (int i = _selectedNodes.Count - 1; i >= 0; i--)
                if (IsInside(_selectedNodes[i], node)) _selectedNodes.RemoveAt(i);
            OnAfterNodeRemove(new TreeNodeCollectionEventArgs(eTreeAction.Code, node, null));
        }

        internal void NodeInserted(Node node, Node parent)
        {
            AfterNodeInsert?.Invoke(this, new TreeNodeCollectionEventArgs(eTreeAction.Code, node, parent));
        }

        internal void NodesCleared()
        {
            if (_selectedNodes.Count > 0) SelectNode(null, eTreeAction.Code);
        }

        private static bool IsInside(Node node, Node ancestor)
        {
            for (Node n = node; n != null; n = n.Parent)
                if (n == ancestor) return true;
            return false;
        }

        #endregion

        #region Selection

        private void SelectNode(Node node, eTreeAction action)
        {
            if (SelectedNode == node && (node == null || _selectedNodes.Count == 1)) return;
            if (node != null)
            {
                var before = new AdvTreeNodeCancelEventArgs(action, node);
                OnBeforeNodeSelect(before);
                if (before.Cancel) return;
            }
            _selectedNodes.Clear();
            if (node != null) _selectedNodes.Add(node);
            OnAfterNodeSelect(new AdvTreeNodeEventArgs(action, node));
            SelectionChanged?.Invoke(this, EventArgs.Empty);
            Invalidate();
        }

        #endregion

        #region Save and load

        /// <summary>Writes the nodes to a file.</summary>
        public void Save(string fileName)
        {
            using (XmlTextWriter writer = new XmlTextWriter(fileName, System.Text.Encoding.UTF8))
            {
                writer.Formatting = Formatting.Indented;
                writer.WriteStartDocument();
                Save(writer);
                writer.WriteEndDocument();
            }
        }

        public void Save(Stream stream)
        {
            XmlTextWriter writer = new XmlTextWriter(stream, System.Text.Encoding.UTF8);
            Save(writer);
            writer.Flush();
        }

        /// <summary>Writes one AdvTree element that holds every node; SerializeNode is raised for each node.</summary>
        public void Save(XmlWriter writer)
        {
            var doc = new XmlDocument();
            XmlElement root = doc.CreateElement("AdvTree");
            doc.AppendChild(root);
            foreach (Node n in _nodes) root.AppendChild(SaveNode(doc, n));
            root.WriteTo(writer);
        }

        private XmlElement SaveNode(XmlDocument doc, Node node)
        {
            XmlElement el = doc.CreateElement("Node");
            el.SetAttribute("Text", node.Text);
            if (!string.IsNullOrEmpty(node.Name)) el.SetAttribute("Name", node.Name);
            if (node.DataKey != null) el.SetAttribute("DataKey", node.DataKeyString);
            if (node.Tag != null) el.SetAttribute("Tag", node.Tag.ToString());
            el.SetAttribute("Expanded", XmlConvert.ToString(node.Expanded));
            if (node.CheckBoxVisible) el.SetAttribute("CheckBoxVisible", "true");
            if (node.Checked) el.SetAttribute("Checked", "true");
            if (!node.DragDropEnabled) el.SetAttribute("DragDropEnabled", "false");
            if (!node.Visible) el.SetAttribute("Visible", "false");
            if (node.Style != null && !string.IsNullOrEmpty(node.Style.Name)) el.SetAttribute("Style", node.Style.Name);
            for (int i = 1; i < node.Cells.Count; i++)
            {
                Cell c = node.Cells[i];
                XmlElement cel = doc.CreateElement("Cell");
                cel.SetAttribute("Text", c.Text);
                if (c.CheckBoxVisible) cel.SetAttribute("CheckBoxVisible", "true");
                if (c.Checked) cel.SetAttribute("Checked", "true");
                if (c.StyleNormal != null && !string.IsNullOrEmpty(c.StyleNormal.Name)) cel.SetAttribute("Style", c.StyleNormal.Name);
                el.AppendChild(cel);
            }
            XmlElement custom = doc.CreateElement("Custom");
            OnSerializeNode(new SerializeNodeEventArgs(node, el, custom));
            if (custom.HasChildNodes || custom.HasAttributes) el.AppendChild(custom);
            if (node.Nodes.Count > 0)
            {
                XmlElement children = doc.CreateElement("Nodes");
                foreach (Node child in node.Nodes) children.AppendChild(SaveNode(doc, child));
                el.AppendChild(children);
            }
            return el;
        }

        /// <summary>Replaces the nodes with those in a file written by Save.</summary>
        public void Load(string fileName)
        {
            var doc = new XmlDocument();
            doc.Load(fileName);
            Load(doc.DocumentElement);
        }

        public void Load(Stream stream)
        {
            var doc = new XmlDocument();
            doc.Load(stream);
            Load(doc.DocumentElement);
        }

        /// <summary>Reads the AdvTree element at (or next after) the reader's position and leaves the reader after it.</summary>
        public void Load(XmlReader reader)
        {
            if (reader.ReadState == ReadState.Initial) reader.Read();
            while (!reader.EOF && !(reader.NodeType == XmlNodeType.Element && reader.Name == "AdvTree"))
                reader.Read();
            if (reader.EOF) return;
            var doc = new XmlDocument();
            XmlNode el = doc.ReadNode(reader);
            Load((XmlElement)el);
        }

        private void Load(XmlElement root)
        {
            BeginUpdate();
            try
            {
                _nodes.Clear();
                if (root == null) return;
                foreach (XmlNode child in root.ChildNodes)
                    if (child is XmlElement el && el.Name == "Node") _nodes.Add(LoadNode(el));
            }
            finally
            {
                EndUpdate();
            }
        }

        private Node LoadNode(XmlElement el)
        {
            var node = new Node(el.GetAttribute("Text"));
            node.Name = el.GetAttribute("Name");
            if (el.HasAttribute("DataKey")) node.DataKey = el.GetAttribute("DataKey");
            if (el.HasAttribute("Tag")) node.Tag = el.GetAttribute("Tag");
            node.CheckBoxVisible = el.GetAttribute("CheckBoxVisible") == "true";
            node.Cells[0].CheckState = el.GetAttribute("Checked") == "true" ? CheckState.Checked : CheckState.Unchecked;
            if (el.GetAttribute("DragDropEnabled") == "false") node.DragDropEnabled = false;
            if (el.GetAttribute("Visible") == "false") node.Visible = false;
            if (el.HasAttribute("Style")) node.Style = _styles[el.GetAttribute("Style")];
            XmlElement custom = null;
            foreach (XmlNode child in el.ChildNodes)
            {
                if (!(child is XmlElement cel)) continue;
                switch (cel.Name)
                {
                    case "Cell":
                        var cell = new Cell(cel.GetAttribute("Text"));
                        cell.CheckBoxVisible = cel.GetAttribute("CheckBoxVisible") == "true";
                        cell.CheckState = cel.GetAttribute("Checked") == "true" ? CheckState.Checked : CheckState.Unchecked;
                        if (cel.HasAttribute("Style")) cell.StyleNormal = _styles[cel.GetAttribute("Style")];
                        node.Cells.Add(cell);
                        break;
                    case "Custom":
                        custom = cel;
                        break;
                    case "Nodes":
                        foreach (XmlNode grand in cel.ChildNodes)
                            if (grand is XmlElement gel && gel.Name == "Node") node.Nodes.Add(LoadNode(gel));
                        break;
                }
            }
            if (el.GetAttribute("Expanded") == "true") node.SetExpandedSilently(true);
            if (custom == null) custom = el.OwnerDocument.CreateElement("Custom");
            OnDeserializeNode(new SerializeNodeEventArgs(node, el, custom));
            return node;
        }

        #endregion

        #region Raising events

        protected internal virtual void OnAfterNodeSelect(AdvTreeNodeEventArgs e) => AfterNodeSelect?.Invoke(this, e);
        protected internal virtual void OnBeforeNodeSelect(AdvTreeNodeCancelEventArgs e) => BeforeNodeSelect?.Invoke(this, e);
        protected internal virtual void OnBeforeExpand(AdvTreeNodeCancelEventArgs e) => BeforeExpand?.Invoke(this, e);
        protected internal virtual void OnAfterExpand(AdvTreeNodeEventArgs e) => AfterExpand?.Invoke(this, e);
        protected internal virtual void OnBeforeCollapse(AdvTreeNodeCancelEventArgs e) => BeforeCollapse?.Invoke(this, e);
        protected internal virtual void OnAfterCollapse(AdvTreeNodeEventArgs e) => AfterCollapse?.Invoke(this, e);
        protected internal virtual void OnBeforeCheck(AdvTreeCellBeforeCheckEventArgs e) => BeforeCheck?.Invoke(this, e);
        protected internal virtual void OnAfterCheck(AdvTreeCellEventArgs e) => AfterCheck?.Invoke(this, e);
        protected virtual void OnNodeClick(TreeNodeMouseEventArgs e) => NodeClick?.Invoke(this, e);
        protected virtual void OnNodeDoubleClick(TreeNodeMouseEventArgs e) => NodeDoubleClick?.Invoke(this, e);
        protected virtual void OnNodeDragFeedback(TreeDragFeedbackEventArgs e) => NodeDragFeedback?.Invoke(this, e);
        protected virtual void OnBeforeNodeDrop(TreeDragDropEventArgs e) => BeforeNodeDrop?.Invoke(this, e);
        protected virtual void OnAfterNodeDrop(TreeDragDropEventArgs e) => AfterNodeDrop?.Invoke(this, e);
        protected virtual void OnAfterNodeRemove(TreeNodeCollectionEventArgs e) => AfterNodeRemove?.Invoke(this, e);
        protected virtual void OnSerializeNode(SerializeNodeEventArgs e) => SerializeNode?.Invoke(this, e);
        protected virtual void OnDeserializeNode(SerializeNodeEventArgs e) => DeserializeNode?.Invoke(this, e);
        protected virtual void OnDataNodeCreated(DataNodeEventArgs e) => DataNodeCreated?.Invoke(this, e);

        #endregion

        #region In-place editing

        /// <summary>Puts a text box over the cell; Enter or leaving it ends the edit, Escape cancels it.</summary>
        internal void BeginCellEdit(Cell cell)
        {
            if (cell == null || cell.Parent == null || !cell.Editable || !cell.Parent.Editable) return;
            EndCellEdit(true);
            var before = new CellEditEventArgs(cell, eTreeAction.Code, cell.Text);
            BeforeCellEdit?.Invoke(this, before);
            if (before.Cancel) return;
            cell.Parent.EnsureVisible();
            LayoutRows();
            int row = _rows.IndexOf(cell.Parent);
            if (row < 0) return;
            _editCell = cell;
            _editor = new TextBox { Text = cell.Text, BorderStyle = BorderStyle.FixedSingle };
            _editor.Bounds = new Rectangle(TextLeft(cell.Parent), row * RowHeight + AutoScrollPosition.Y, Math.Max(60, ClientSize.Width - TextLeft(cell.Parent)), RowHeight);
            _editor.KeyDown += (s, e) =>
            {
                if (e.KeyCode == Keys.Enter) { e.SuppressKeyPress = true; EndCellEdit(true); }
                else if (e.KeyCode == Keys.Escape) { e.SuppressKeyPress = true; EndCellEdit(false); }
            };
            _editor.LostFocus += (s, e) => EndCellEdit(true);
            Controls.Add(_editor);
            _editor.Focus();
            _editor.SelectAll();
        }

        /// <summary>Ends the edit: CellEditEnding may change NewText or cancel; then the cell takes NewText.</summary>
        public void EndCellEdit(bool commit)
        {
            if (_editor == null) return;
            TextBox editor = _editor;
            Cell cell = _editCell;
            _editor = null;
            _editCell = null;
            if (commit)
            {
                var e = new CellEditEventArgs(cell, eTreeAction.Keyboard, editor.Text);
                CellEditEnding?.Invoke(this, e);
                if (!e.Cancel)
                {
                    cell.Text = e.NewText;
                    AfterCellEdit?.Invoke(this, e);
                }
                AfterCellEditComplete?.Invoke(this, e);
            }
            Controls.Remove(editor);
            editor.Dispose();
            Focus();
            Invalidate();
        }

        #endregion

        #region Layout and painting

        private int RowHeight => View == eView.Tile ? Math.Max(20, TileSize.Height) : Math.Max(18, Font.Height + 4);

        internal void InvalidateLayout()
        {
            if (_updateCount > 0) return;
            LayoutRows();
            Invalidate();
        }

        private void LayoutRows()
        {
            _rows.Clear();
            AddRows(_nodes);
            AutoScrollMinSize = new Size(0, _rows.Count * RowHeight);
        }

        private void AddRows(NodeCollection nodes)
        {
            foreach (Node n in nodes)
            {
                if (!n.Visible) continue;
                _rows.Add(n);
                if (n.Expanded) AddRows(n.Nodes);
            }
        }

        private int ButtonLeft(Node n) => View == eView.Tile ? -100 : 2 + n.Level * Indent;

        private int CheckLeft(Node n) => View == eView.Tile ? 2 : ButtonLeft(n) + Indent;

        private int ImageLeft(Node n) => CheckLeft(n) + (n.CheckBoxVisible ? 16 : 0);

        private int TextLeft(Node n)
        {
            Image img = n.Cells[0].Images.Current(n.Expanded);
            int w = img == null ? 0 : Math.Min(img.Width, RowHeight) + 3;
            return ImageLeft(n) + w;
        }

        private static bool ShowsExpandButton(Node n) =>
            n.ExpandVisibility == eNodeExpandVisibility.Visible ||
            (n.ExpandVisibility == eNodeExpandVisibility.Auto && n.Nodes.Count > 0);

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (_rows.Count == 0 && _nodes.Count > 0) LayoutRows();
            Graphics g = e.Graphics;
            int h = RowHeight;
            for (int i = 0; i < _rows.Count; i++)
            {
                int y = i * h + AutoScrollPosition.Y;
                if (y + h < 0 || y > ClientSize.Height) continue;
                DrawRow(g, _rows[i], y, h);
            }
        }

        private void DrawRow(Graphics g, Node n, int y, int h)
        {
            bool selected = _selectedNodes.Contains(n);
            ElementStyle style = n.Style ?? NodeStyle;
            Font font = style?.Font ?? Font;
            Color textColor = !Enabled || !n.Enabled ? SystemColors.GrayText : style != null && !style.TextColor.IsEmpty ? style.TextColor : ForeColor;
            if (selected)
            {
                using (var b = new SolidBrush(Focused ? SystemColors.Highlight : SystemColors.ControlLight))
                    g.FillRectangle(b, 0, y, ClientSize.Width, h);
                if (Focused) textColor = SystemColors.HighlightText;
            }
            int mid = y + h / 2;
            if (View == eView.Tree && ExpandButtonVisible && ShowsExpandButton(n))
            {
                int bx = ButtonLeft(n);
                if (ExpandButtonType == eExpandButtonType.Triangle)
                {
                    Point[] tri = n.Expanded
                        ? new[] { new Point(bx + 2, mid - 3), new Point(bx + 10, mid - 3), new Point(bx + 6, mid + 2) }
                        : new[] { new Point(bx + 4, mid - 5), new Point(bx + 4, mid + 4), new Point(bx + 9, mid) };
                    g.FillPolygon(Brushes.DimGray, tri);
                }
                else
                {
                    g.DrawRectangle(Pens.Gray, bx + 1, mid - 5, 9, 9);
                    g.DrawLine(Pens.Black, bx + 3, mid, bx + 8, mid);
                    if (!n.Expanded) g.DrawLine(Pens.Black, bx + 5, mid - 3, bx + 5, mid + 2);
                }
            }
            if (n.CheckBoxVisible)
            {
                if (n.CheckState == CheckState.Indeterminate)
                    ControlPaint.DrawMixedCheckBox(g, CheckLeft(n), mid - 6, 13, 13, ButtonState.Checked | ButtonState.Flat);
                else
                    ControlPaint.DrawCheckBox(g, CheckLeft(n), mid - 6, 13, 13, n.Checked ? ButtonState.Checked | ButtonState.Flat : ButtonState.Flat);
            }
            Image img = n.Cells[0].Images.Current(n.Expanded);
            if (img != null)
            {
                int size = Math.Min(img.Height, h);
                g.DrawImage(img, new Rectangle(ImageLeft(n), mid - size / 2, Math.Min(img.Width, h), size));
            }
            int x = TextLeft(n);
            if (View == eView.Tile && n.Cells.Count > 1)
            {
                TextRenderer.DrawText(g, n.Text, font, new Point(x, y + 1), textColor);
                for (int c = 1; c < n.Cells.Count; c++)
                {
                    ElementStyle cs = n.Cells[c].StyleNormal;
                    Color cc = cs != null && !cs.TextColor.IsEmpty ? cs.TextColor : textColor;
                    TextRenderer.DrawText(g, n.Cells[c].Text, cs?.Font ?? Font, new Point(x, y + 1 + c * (font.Height)), cc);
                }
                return;
            }
            for (int c = 0; c < n.Cells.Count; c++)
            {
                Cell cell = n.Cells[c];
                if (c > 0 && cell.CheckBoxVisible)
                {
                    ControlPaint.DrawCheckBox(g, x, mid - 6, 13, 13, cell.Checked ? ButtonState.Checked | ButtonState.Flat : ButtonState.Flat);
                    x += 16;
                }
                string text = cell.Text;
                Size sz = TextRenderer.MeasureText(g, text, font);
                TextRenderer.DrawText(g, text, font, new Rectangle(x, y, Math.Max(sz.Width, 1) + 4, h), textColor, TextFormatFlags.VerticalCenter | TextFormatFlags.Left | TextFormatFlags.NoPrefix);
                x += Math.Max(sz.Width + 12, c < _columns.Count ? _columns[c].Width.Absolute : 0);
            }
        }

        #endregion

        #region Mouse and keys

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            Focus();
            Node n = GetNodeAt(e.X, e.Y);
            _mouseDownNode = n;
            _mouseDownPoint = e.Location;
            if (n == null) return;
            NodeMouseDown?.Invoke(this, new TreeNodeMouseEventArgs(n, e.Button, e.Clicks, e.Delta, e.X, e.Y));
            if (e.Button == MouseButtons.Left && View == eView.Tree && ShowsExpandButton(n) && e.X >= ButtonLeft(n) && e.X < ButtonLeft(n) + Indent)
            {
                n.Toggle();
                _mouseDownNode = null;
                return;
            }
            if (e.Button == MouseButtons.Left && n.CheckBoxVisible && e.X >= CheckLeft(n) && e.X < CheckLeft(n) + 16)
            {
                n.Cells[0].SetChecked(!n.Checked, eTreeAction.Mouse);
                _mouseDownNode = null;
                return;
            }
            if (n.Selectable && n.Enabled)
            {
                if (e.Button == MouseButtons.Left && CellEdit && n == SelectedNode && e.Clicks == 1)
                {
                    _mouseDownNode = null;
                    BeginCellEdit(n.Cells[0]);
                    return;
                }
                if (MultiSelect && (ModifierKeys & Keys.Control) == Keys.Control && SelectedNode != null
                    && (MultiSelectRule == eMultiSelectRule.AnyNode || n.Parent == SelectedNode.Parent))
                {
                    // Ctrl+click adds the node to, or takes it out of, the selection.
                    if (_selectedNodes.Contains(n)) _selectedNodes.Remove(n); else _selectedNodes.Add(n);
                    SelectionChanged?.Invoke(this, EventArgs.Empty);
                    Invalidate();
                }
                else
                {
                    SelectNode(n, eTreeAction.Mouse);
                }
            }
            if (e.Clicks == 2)
            {
                OnNodeDoubleClick(new TreeNodeMouseEventArgs(n, e.Button, 2, e.Delta, e.X, e.Y));
                if (AutoExpandOnClick || View == eView.Tree) { if (n.Nodes.Count > 0) n.Toggle(); }
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            Node n = GetNodeAt(e.X, e.Y);
            if (n != null && n == _mouseDownNode)
            {
                var args = new TreeNodeMouseEventArgs(n, e.Button, 1, e.Delta, e.X, e.Y);
                NodeMouseUp?.Invoke(this, args);
                OnNodeClick(args);
                if (e.Button == MouseButtons.Right && n.ContextMenu is ContextMenuStrip strip)
                {
                    // Show(control, point) gives the menu its SourceControl in .NET; Mono sets it only on its own
                    // right-click path, through its internal SetSourceControl, which this calls where it exists.
                    typeof(ContextMenuStrip).GetMethod("SetSourceControl", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)?.Invoke(strip, new object[] { this });
                    strip.Show(this, e.Location);
                }
                else if (e.Button == MouseButtons.Right && n.ContextMenu is ContextMenu menu)
                    menu.Show(this, e.Location);
            }
            _mouseDownNode = null;
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (e.Button != MouseButtons.Left || _mouseDownNode == null || !DragDropEnabled || !_mouseDownNode.DragDropEnabled) return;
            Size drag = SystemInformation.DragSize;
            if (Math.Abs(e.X - _mouseDownPoint.X) < drag.Width && Math.Abs(e.Y - _mouseDownPoint.Y) < drag.Height) return;
            _dragNode = _mouseDownNode;
            _mouseDownNode = null;
            bool oldAllowDrop = AllowDrop;
            AllowDrop = true;
            try
            {
                DoDragDrop(_dragNode, DragDropEffects.Move | DragDropEffects.Copy);
            }
            finally
            {
                AllowDrop = oldAllowDrop;
                _dragNode = null;
            }
        }

        protected override void OnDragOver(DragEventArgs e)
        {
            base.OnDragOver(e);
            if (_dragNode == null) return;
            TreeDragFeedbackEventArgs feedback = DragFeedback(e);
            e.Effect = feedback == null || !feedback.AllowDrop ? DragDropEffects.None : feedback.Effect;
        }

        protected override void OnDragDrop(DragEventArgs e)
        {
            base.OnDragDrop(e);
            if (_dragNode == null) return;
            TreeDragFeedbackEventArgs feedback = DragFeedback(e);
            if (feedback == null || !feedback.AllowDrop) return;
            DropNode(_dragNode, feedback.ParentNode, feedback.InsertPosition, feedback.Effect == DragDropEffects.Copy);
        }

        private TreeDragFeedbackEventArgs DragFeedback(DragEventArgs e)
        {
            Point p = PointToClient(new Point(e.X, e.Y));
            Node target = GetNodeAt(p);
            if (target != null && IsInside(target, _dragNode)) return null;
            bool copy = (e.KeyState & 8) != 0 && DragDropNodeCopyEnabled;
            var feedback = new TreeDragFeedbackEventArgs(_dragNode, target, -1, copy ? DragDropEffects.Copy : DragDropEffects.Move);
            OnNodeDragFeedback(feedback);
            return feedback;
        }

        /// <summary>
        /// Drops the node under a new parent (Nothing: the root) at an insert position (-1: the end). BeforeNodeDrop may
        /// cancel it and so take the move upon itself; AfterNodeDrop follows a drop the tree made.
        /// </summary>
        internal void DropNode(Node node, Node newParent, int insertPosition, bool isCopy)
        {
            var args = new TreeDragDropEventArgs(eTreeAction.Mouse, new[] { node }, node.Parent, newParent, isCopy, insertPosition);
            OnBeforeNodeDrop(args);
            if (args.Cancel) return;
            Node moved = args.IsCopy ? node.DeepCopy() : node;
            NodeCollection target = args.NewParentNode == null ? _nodes : args.NewParentNode.Nodes;
            if (!args.IsCopy) node.Remove();
            if (args.InsertPosition >= 0 && args.InsertPosition <= target.Count) target.Insert(args.InsertPosition, moved);
            else target.Add(moved);
            args.NewParentNode?.Expand();
            SelectNode(moved, eTreeAction.Mouse);
            OnAfterNodeDrop(new TreeDragDropEventArgs(eTreeAction.Mouse, new[] { moved }, args.OldParentNode, args.NewParentNode, args.IsCopy, args.InsertPosition));
        }

        protected override bool IsInputKey(Keys keyData)
        {
            switch (keyData & Keys.KeyCode)
            {
                case Keys.Up:
                case Keys.Down:
                case Keys.Left:
                case Keys.Right:
                    return true;
            }
            return base.IsInputKey(keyData);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Handled) return;
            Node sel = SelectedNode;
            int row = sel == null ? -1 : _rows.IndexOf(sel);
            switch (e.KeyCode)
            {
                case Keys.Down:
                    if (row + 1 < _rows.Count) SelectNode(_rows[row + 1], eTreeAction.Keyboard);
                    break;
                case Keys.Up:
                    if (row > 0) SelectNode(_rows[row - 1], eTreeAction.Keyboard);
                    break;
                case Keys.Right:
                    sel?.Expand();
                    break;
                case Keys.Left:
                    if (sel != null && sel.Expanded) sel.Collapse();
                    else if (sel?.Parent != null) SelectNode(sel.Parent, eTreeAction.Keyboard);
                    break;
                case Keys.Space:
                    if (sel != null && sel.CheckBoxVisible) sel.Cells[0].SetChecked(!sel.Checked, eTreeAction.Keyboard);
                    break;
                case Keys.F2:
                    if (sel != null && CellEdit) BeginCellEdit(sel.Cells[0]);
                    break;
            }
        }

        protected override void OnGotFocus(EventArgs e)
        {
            base.OnGotFocus(e);
            Invalidate();
        }

        protected override void OnLostFocus(EventArgs e)
        {
            base.OnLostFocus(e);
            Invalidate();
        }

        #endregion
    }
}
