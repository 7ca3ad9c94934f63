// Stand-in for DevComponents.DotNetBar.Controls.DataGridViewMaskedTextBoxAdvColumn (DevComponents DotNetBar): a text column
// with an input mask.
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class DataGridViewMaskedTextBoxAdvColumn : DataGridViewTextBoxColumn
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
    }
}
