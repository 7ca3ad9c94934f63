// Stand-in for DevComponents.DotNetBar.AdvPropertyGrid (DevComponents DotNetBar): a System.Windows.Forms.PropertyGrid that
// edits its SelectedObject.
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class AdvPropertyGrid : PropertyGrid, ISupportInitialize
    {
        public Color GridLinesColor { get => LineColor; set => LineColor = value; }

        /// <summary>Ends an edit in progress so its value reaches the object.</summary>
        public void CommitEdit()
        {
            Validate();
            Refresh();
        }

        public void BeginInit() { }

        public void EndInit() { }
    }
}
