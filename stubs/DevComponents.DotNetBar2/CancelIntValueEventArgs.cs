// Stand-in for DevComponents.DotNetBar.CancelIntValueEventArgs (DevComponents DotNetBar): data of SliderItem.ValueChanging.
using System;

namespace DevComponents.DotNetBar
{
    public class CancelIntValueEventArgs : EventArgs
    {
        public int NewValue { get; set; }
        public bool Cancel { get; set; }
        public eEventSource EventSource { get; set; }
    }
}
