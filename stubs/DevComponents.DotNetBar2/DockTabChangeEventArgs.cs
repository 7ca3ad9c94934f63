// Stand-in for DevComponents.DotNetBar.DockTabChangeEventArgs (DevComponents DotNetBar): data of a change of a bar's selected tab.
using System;

namespace DevComponents.DotNetBar
{
    public class DockTabChangeEventArgs : EventArgs
    {
        public DockTabChangeEventArgs(BaseItem oldTab, BaseItem newTab)
        {
            OldTab = oldTab;
            NewTab = newTab;
        }

        public BaseItem OldTab { get; }
        public BaseItem NewTab { get; }
        public bool Cancel { get; set; }
    }
}
