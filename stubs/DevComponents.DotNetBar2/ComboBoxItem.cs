// Stand-in for DevComponents.DotNetBar.ComboBoxItem (DevComponents DotNetBar): an item shown as a drop-down list (ComboBoxEx).
// Choosing an entry raises SelectedIndexChanged.
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ComboBoxItem : BaseItem
    {
        private readonly Controls.ComboBoxEx _combo = new Controls.ComboBoxEx { Width = 96, Margin = new System.Windows.Forms.Padding(1), DropDownStyle = ComboBoxStyle.DropDownList };

        public ComboBoxItem()
        {
            _combo.SelectedIndexChanged += (s, e) => SelectedIndexChanged?.Invoke(this, e);
            _combo.SelectedValueChanged += (s, e) => SelectedValueChanged?.Invoke(this, e);
        }

        public ComboBoxItem(string name) : this() { Name = name; }

        public ComboBoxItem(string name, string text) : this() { Name = name; Text = text; }

        public event EventHandler SelectedIndexChanged;

        /// <summary>Raised with the list's own, so a binding to SelectedValue follows the choice.</summary>
        public event EventHandler SelectedValueChanged;

        /// <summary>The drop-down list the item shows.</summary>
        public Controls.ComboBoxEx ComboBoxEx => _combo;

        public ComboBox.ObjectCollection Items => _combo.Items;
        public int SelectedIndex { get => _combo.SelectedIndex; set => _combo.SelectedIndex = value; }
        public object SelectedItem { get => _combo.SelectedItem; set => _combo.SelectedItem = value; }
        public object SelectedValue { get => _combo.SelectedValue; set => _combo.SelectedValue = value; }
        public int ComboWidth { get => _combo.Width; set => _combo.Width = value; }
        public int DropDownHeight { get => _combo.DropDownHeight; set { if (value > 0) _combo.DropDownHeight = value; } }
        public int DropDownWidth { get => _combo.DropDownWidth; set { if (value > 0) _combo.DropDownWidth = value; } }
        public int ItemHeight { get => _combo.ItemHeight; set { if (value > 0) _combo.ItemHeight = value; } }
        public ComboBoxStyle DropDownStyle { get => _combo.DropDownStyle; set => _combo.DropDownStyle = value; }
        public string DisplayMember { get => _combo.DisplayMember; set => _combo.DisplayMember = value; }
        public string GlobalName { get; set; }
        /// <summary>
        /// Caption is only stored here and no caption is shown beside the list, unlike DotNetBar,
        /// which draws it next to the combo box.
        /// </summary>
        public string Caption { get; set; }

        protected override Control CreateView() => _combo;

        protected override void UpdateView(Control view) { }
    }
}
