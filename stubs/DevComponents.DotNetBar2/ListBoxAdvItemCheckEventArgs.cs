// Stand-in for DevComponents.DotNetBar.ListBoxAdvItemCheckEventArgs (DevComponents DotNetBar): the list entry whose check
// state changed.
using System;

namespace DevComponents.DotNetBar
{
    public class ListBoxAdvItemCheckEventArgs : EventArgs
    {
        public ListBoxAdvItemCheckEventArgs(ListBoxItem item) { Item = item; }

        public ListBoxItem Item { get; }
        public bool Cancel { get; set; }
    }
}
