// Stand-in for DevComponents.AdvTree.Cell (DevComponents AdvTree): one cell of a node (text, check box, images,
// styles, tag); the node's first cell holds the node's own text.
using System;
using System.ComponentModel;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace DevComponents.AdvTree
{
    [ToolboxItem(false), DesignTimeVisible(false)]
    public class Cell : Component
    {
        private string _text = "";
        private CheckState _checkState = CheckState.Unchecked;

        public Cell()
        {
            Images = new CellImages(this);
        }

        public Cell(string text) : this()
        {
            _text = text ?? "";
        }

        public Cell(string text, ElementStyle style) : this(text)
        {
            StyleNormal = style;
        }

        /// <summary>The node that holds the cell.</summary>
        public Node Parent { get; internal set; }

        public string Name { get; set; } = "";

        public string Text
        {
            get => _text;
            set { _text = value ?? ""; Parent?.Invalidate(); }
        }

        public object Tag { get; set; }

        public CellImages Images { get; }

        public bool Editable { get; set; } = true;
        public bool Enabled { get; set; } = true;
        public bool CheckBoxVisible { get; set; }
        public string Tooltip { get; set; }

        public ElementStyle StyleNormal { get; set; }
        public ElementStyle StyleSelected { get; set; }
        public ElementStyle StyleMouseOver { get; set; }
        public ElementStyle StyleDisabled { get; set; }

        public bool Checked
        {
            get => _checkState != CheckState.Unchecked;
            set => SetChecked(value, eTreeAction.Code);
        }

        public CheckState CheckState
        {
            get => _checkState;
            set
            {
                if (_checkState == value) return;
                _checkState = value;
                Parent?.TreeControl?.OnAfterCheck(new AdvTreeCellEventArgs(eTreeAction.Code, this));
                Parent?.Invalidate();
            }
        }

        /// <summary>Sets the check state and raises the tree's BeforeCheck/AfterCheck with the given action.</summary>
        public void SetChecked(bool value, eTreeAction action)
        {
            CheckState newState = value ? CheckState.Checked : CheckState.Unchecked;
            if (_checkState == newState) return;
            AdvTree tree = Parent?.TreeControl;
            var before = new AdvTreeCellBeforeCheckEventArgs(this, action, newState);
            tree?.OnBeforeCheck(before);
            if (before.Cancel) return;
            _checkState = newState;
            tree?.OnAfterCheck(new AdvTreeCellEventArgs(action, this));
            Parent?.Invalidate();
        }

        internal Cell Copy()
        {
            var c = new Cell(_text);
            c.Name = Name;
            c.Tag = Tag;
            c._checkState = _checkState;
            c.Editable = Editable;
            c.Enabled = Enabled;
            c.CheckBoxVisible = CheckBoxVisible;
            c.Tooltip = Tooltip;
            c.StyleNormal = StyleNormal;
            c.StyleSelected = StyleSelected;
            c.StyleMouseOver = StyleMouseOver;
            c.StyleDisabled = StyleDisabled;
            c.Images.Image = Images.Image;
            c.Images.ImageExpanded = Images.ImageExpanded;
            c.Images.ImageIndex = Images.ImageIndex;
            return c;
        }

        public override string ToString() => _text;
    }
}
