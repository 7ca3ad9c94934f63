// Stand-in for DevComponents.DotNetBar.Controls.DataGridViewIntegerInputColumn (DevComponents DotNetBar): a column of whole
// numbers between MinValue and MaxValue, edited as text.
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class DataGridViewIntegerInputColumn : DataGridViewTextBoxColumn
    {
        public DataGridViewIntegerInputColumn()
        {
            ValueType = typeof(int);
        }

        /// <summary>
        /// MinValue, MaxValue and ShowUpDown are only stored here: nothing limits entered numbers
        /// or shows a spinner, unlike DotNetBar's integer editor.
        /// </summary>
        public int MinValue { get; set; } = int.MinValue;
        public int MaxValue { get; set; } = int.MaxValue;
        public bool ShowUpDown { get; set; }
        public int Increment { get; set; } = 1;
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();

        public override object Clone()
        {
            var c = (DataGridViewIntegerInputColumn)base.Clone();
            c.MinValue = MinValue;
            c.MaxValue = MaxValue;
            c.ShowUpDown = ShowUpDown;
            return c;
        }
    }
}
