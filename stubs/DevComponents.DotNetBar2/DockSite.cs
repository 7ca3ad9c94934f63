// Stand-in for DevComponents.DotNetBar.DockSite (DevComponents DotNetBar): a docked area of a form or user control that holds
// Bars; the fill site holds the document bars.
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class DockSite : Panel
    {
        public DocumentDockContainer DocumentDockContainer { get; set; }

        internal DotNetBarManager Manager { get; set; }

        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            if (e.Control is Bar b)
            {
                b.Manager = Manager;
                if (DocumentDockContainer != null || Dock == DockStyle.Fill) b.Dock = DockStyle.Fill;
            }
        }
    }
}
