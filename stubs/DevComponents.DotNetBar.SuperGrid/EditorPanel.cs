// Stand-in for DevComponents.DotNetBar.SuperGrid.EditorPanel (DevComponents SuperGrid): the panel a cell editor is shown in.
using System.ComponentModel;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.SuperGrid
{
    [ToolboxItem(false)]
    public class EditorPanel : Panel
    {
        public GridCell GridCell { get; set; }
    }
}
