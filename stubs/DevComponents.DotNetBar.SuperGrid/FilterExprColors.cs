// Stand-in for DevComponents.DotNetBar.SuperGrid.FilterExprColors (DevComponents SuperGrid): the colours of filter
// expressions. The stand-in shows no filter row and only keeps them.
using System.ComponentModel;
using System.Drawing;

namespace DevComponents.DotNetBar.SuperGrid
{
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class FilterExprColors
    {
        public Color SysFunction { get; set; } = Color.Empty;
        public Color Operator { get; set; } = Color.Empty;
    }
}
