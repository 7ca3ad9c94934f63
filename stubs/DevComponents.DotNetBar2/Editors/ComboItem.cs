// Stand-in for DevComponents.Editors.ComboItem (DevComponents DotNetBar Editors): an entry of a ComboBoxEx; the list shows its Text.
using System.ComponentModel;
using System.Drawing;

namespace DevComponents.Editors
{
    [ToolboxItem(false), DesignTimeVisible(false)]
    public class ComboItem : Component
    {
        public ComboItem() { }

        public ComboItem(string text) { Text = text; }

        public ComboItem(string text, object value) { Text = text; Value = value; }

        public string Text { get; set; } = "";
        public object Value { get; set; }
        public object Tag { get; set; }
        public Image Image { get; set; }
        public Color ForeColor { get; set; }

        public override string ToString() => Text;
    }
}
