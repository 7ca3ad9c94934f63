// Stand-in for DevComponents.DotNetBar.DockTabChangeEventArgs (DevComponents DotNetBar): data of a change of a bar's selected tab.
using System;

namespace DevComponents.DotNetBar
{
    public class DockTabChangeEventArgs : EventArgs
    {
        public DockTabChangeEventArgs(DockContainerItem oldTab, DockContainerItem newTab)
        {
            OldTab = oldTab;
            NewTab = newTab;
        }

        public DockContainerItem OldTab { get; }
        public DockContainerItem NewTab { get; }
        public bool Cancel { get; set; }
    }
}
