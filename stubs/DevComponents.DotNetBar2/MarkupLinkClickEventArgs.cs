// Stand-in for DevComponents.DotNetBar.MarkupLinkClickEventArgs (DevComponents DotNetBar): data of a click on a link in a label.
using System;

namespace DevComponents.DotNetBar
{
    public class MarkupLinkClickEventArgs : EventArgs
    {
        public MarkupLinkClickEventArgs(string name, string href)
        {
            Name = name;
            HRef = href;
        }

        public string Name { get; }
        public string HRef { get; }
    }
}
