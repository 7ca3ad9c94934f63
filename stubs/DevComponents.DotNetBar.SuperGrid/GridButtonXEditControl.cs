// Stand-in for DevComponents.DotNetBar.SuperGrid.GridButtonXEditControl (DevComponents SuperGrid): the button cell editor (pressing it marks the row dirty). As a GridColumn's EditorType it
// tells the stand-in grid which kind of cell to show.
using System.ComponentModel;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.SuperGrid
{
    [ToolboxItem(false)]
    public class GridButtonXEditControl : Button
    {

    }
}
