// Stand-in for DevComponents.DotNetBar.SuperGrid.GridColorPickerEditControl (DevComponents SuperGrid): the colour picker cell editor (a cell that shows its colour and opens a colour dialog). As a GridColumn's EditorType it
// tells the stand-in grid which kind of cell to show.
using System.ComponentModel;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.SuperGrid
{
    [ToolboxItem(false)]
    public class GridColorPickerEditControl : Button
    {

    }
}
