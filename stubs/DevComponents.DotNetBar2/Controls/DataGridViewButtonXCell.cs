// Stand-in for DevComponents.DotNetBar.Controls.DataGridViewButtonXCell (DevComponents DotNetBar): a button cell that raises
// its column's Click.
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class DataGridViewButtonXCell : DataGridViewButtonCell
    {
        public string Text { get; set; }

        protected override object GetFormattedValue(object value, int rowIndex, ref DataGridViewCellStyle cellStyle,
            System.ComponentModel.TypeConverter valueTypeConverter, System.ComponentModel.TypeConverter formattedValueTypeConverter,
            DataGridViewDataErrorContexts context)
        {
            if (Text != null) return Text;
            return base.GetFormattedValue(value, rowIndex, ref cellStyle, valueTypeConverter, formattedValueTypeConverter, context);
        }

        protected override void OnMouseClick(DataGridViewCellMouseEventArgs e)
        {
            base.OnMouseClick(e);
            (OwningColumn as DataGridViewButtonXColumn)?.OnClick(this);
        }
    }
}
