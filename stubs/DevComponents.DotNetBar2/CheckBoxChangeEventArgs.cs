// Stand-in for DevComponents.DotNetBar.CheckBoxChangeEventArgs (DevComponents DotNetBar): data of CheckBoxItem.CheckedChanged.
using System;

namespace DevComponents.DotNetBar
{
    public class CheckBoxChangeEventArgs : EventArgs
    {
        public CheckBoxChangeEventArgs(CheckBoxItem item, eEventSource eventSource)
        {
            NewChecked = item;
            EventSource = eventSource;
        }

        /// <summary>The check box whose state changed.</summary>
        public CheckBoxItem NewChecked { get; }

        public eEventSource EventSource { get; }

        public bool Cancel { get; set; }
    }
}
