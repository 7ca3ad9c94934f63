// Stand-in for DevComponents.DotNetBar.Controls.DataGridViewButtonXColumn (DevComponents DotNetBar): a button column; a click
// on a cell's button raises the column's Click with the cell as sender.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class DataGridViewButtonXColumn : DataGridViewButtonColumn
    {
        public DataGridViewButtonXColumn()
        {
            CellTemplate = new DataGridViewButtonXCell();
        }

        public event EventHandler Click;

        public eButtonColor ColorTable { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public Image Image { get; set; }
        public eImagePosition ImagePosition { get; set; }


        internal void OnClick(DataGridViewButtonXCell cell) => Click?.Invoke(cell, EventArgs.Empty);
    }
}
