// Stand-in for DevComponents.DotNetBar.SuperGrid.GridComboBoxExEditControl (DevComponents SuperGrid): the drop-down list cell editor; its DataSource gives the choices. As a GridColumn's EditorType it
// tells the stand-in grid which kind of cell to show.
using System.ComponentModel;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.SuperGrid
{
    [ToolboxItem(false)]
    public class GridComboBoxExEditControl : ComboBox
    {

    }
}
