// Stand-in for DevComponents.AdvTree.ColumnHeader (DevComponents AdvTree): a column of a multi-column tree.
using System.ComponentModel;

namespace DevComponents.AdvTree
{
    [ToolboxItem(false), DesignTimeVisible(false)]
    public class ColumnHeader : Component
    {
        public ColumnHeader()
        {
        }

        public ColumnHeader(string text)
        {
            Text = text;
        }

        public string Name { get; set; } = "";
        public string Text { get; set; } = "";
        public string DataFieldName { get; set; } = "";
        public bool Visible { get; set; } = true;
        public ColumnWidth Width { get; } = new ColumnWidth();
    }
}
