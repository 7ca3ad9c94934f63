// Stand-in for DevComponents.DotNetBar.PopupItem (DevComponents DotNetBar): an item that can open a pop-up. A Container pop-up
// raises PopupContainerLoad (whose handler fills PopupContainerControl), shows that panel below the item, and raises
// PopupContainerUnload when it closes.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class PopupItem : BaseItem
    {
        public event EventHandler PopupContainerLoad;
        public event EventHandler PopupContainerUnload;

        public ePopupType PopupType { get; set; }

        /// <summary>The panel of the open Container pop-up (null while closed).</summary>
        public PopupContainerControl PopupContainerControl { get; private set; }

        /// <summary>Opens the Container pop-up below the given control.</summary>
        protected void ShowContainerPopup(Control below)
        {
            PopupContainerControl = new PopupContainerControl();
            OnPopupContainerLoad(EventArgs.Empty);
            var host = new ToolStripControlHost(PopupContainerControl) { Margin = System.Windows.Forms.Padding.Empty, Padding = System.Windows.Forms.Padding.Empty, AutoSize = true };
            var drop = new ToolStripDropDown { Padding = System.Windows.Forms.Padding.Empty };
            drop.Items.Add(host);
            drop.Closed += (s, e) =>
            {
                OnPopupContainerUnload(EventArgs.Empty);
                PopupContainerControl = null;
            };
            drop.Show(below, new Point(0, below.Height));
        }

        protected virtual void OnPopupContainerLoad(EventArgs e) => PopupContainerLoad?.Invoke(this, e);

        protected virtual void OnPopupContainerUnload(EventArgs e) => PopupContainerUnload?.Invoke(this, e);
    }
}
