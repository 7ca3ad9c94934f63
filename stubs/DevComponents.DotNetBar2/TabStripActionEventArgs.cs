// Stand-in for DevComponents.DotNetBar.TabStripActionEventArgs (DevComponents DotNetBar): data of a tab's close request.
using System;

namespace DevComponents.DotNetBar
{
    public class TabStripActionEventArgs : EventArgs
    {
        public TabStripActionEventArgs(TabItem tab) { Tab = tab; }

        public TabItem Tab { get; }
        public bool Cancel { get; set; }
    }
}
