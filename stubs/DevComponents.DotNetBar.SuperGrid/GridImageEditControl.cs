// Stand-in for DevComponents.DotNetBar.SuperGrid.GridImageEditControl (DevComponents SuperGrid): the image cell editor. As a GridColumn's EditorType it
// tells the stand-in grid which kind of cell to show.
using System.ComponentModel;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.SuperGrid
{
    [ToolboxItem(false)]
    public class GridImageEditControl : PictureBox
    {
        public ImageSizeMode ImageSizeMode { get; set; } = ImageSizeMode.Normal;
    }
}
