// Stand-in for DevComponents.DotNetBar.PopupItem (DevComponents DotNetBar): an item that can open a pop-up.
using System;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class PopupItem : BaseItem
    {
        public event EventHandler PopupContainerLoad;
        public event EventHandler PopupContainerUnload;

        public ePopupType PopupType { get; set; }

        /// <summary>The control a Container pop-up shows; set by the PopupContainerLoad handler.</summary>
        public Control PopupContainerControl { get; set; }

        protected virtual void OnPopupContainerLoad(EventArgs e) => PopupContainerLoad?.Invoke(this, e);

        protected virtual void OnPopupContainerUnload(EventArgs e) => PopupContainerUnload?.Invoke(this, e);
    }
}
