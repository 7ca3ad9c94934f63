// Stand-in for DevComponents.DotNetBar.DockTabClosingEventArgs (DevComponents DotNetBar): data of a docked tab about to close.
// RemoveDockTab asks the bar to take the tab away; Cancel keeps it open.
using System;

namespace DevComponents.DotNetBar
{
    public class DockTabClosingEventArgs : EventArgs
    {
        public DockTabClosingEventArgs(DockContainerItem item, eEventSource source)
        {
            DockContainerItem = item;
            Source = source;
        }

        public DockContainerItem DockContainerItem { get; }
        public eEventSource Source { get; }
        public bool Cancel { get; set; }
        public bool RemoveDockTab { get; set; }
    }
}
