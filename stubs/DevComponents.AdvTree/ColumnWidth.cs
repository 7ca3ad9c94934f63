// Stand-in for DevComponents.AdvTree.ColumnWidth (DevComponents AdvTree): a column's width, fixed or sized to its contents.
using System.ComponentModel;

namespace DevComponents.AdvTree
{
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class ColumnWidth
    {
        public int Absolute { get; set; } = 100;
        public int Relative { get; set; }
        public bool AutoSize { get; set; }
    }
}
