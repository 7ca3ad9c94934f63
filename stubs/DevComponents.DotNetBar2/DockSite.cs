// Stand-in for DevComponents.DotNetBar.DockSite (DevComponents DotNetBar): a docked area of a form or user control that holds
// Bars; the fill site holds the document bars.
using System;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class DockSite : Panel
    {
        private DocumentDockContainer _documents;

        /// <summary>The site's document layout; a site with one (or docked Fill) fills its bars, whenever it is set.</summary>
        public DocumentDockContainer DocumentDockContainer
        {
            get => _documents;
            set { _documents = value; FillBars(); }
        }

        internal DotNetBarManager Manager { get; set; }

        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            if (e.Control is Bar b) b.Manager = Manager;
            FillBars();
        }

        protected override void OnDockChanged(EventArgs e)
        {
            base.OnDockChanged(e);
            FillBars();
        }

        /// <summary>The bars fill the site when it holds documents, in whichever order the site's Dock, its
        /// DocumentDockContainer and its bars were set.</summary>
        private void FillBars()
        {
            if (DocumentDockContainer == null && Dock != DockStyle.Fill) return;
            foreach (Control c in Controls)
                if (c is Bar b) b.Dock = DockStyle.Fill;
        }
    }
}
