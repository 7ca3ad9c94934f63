// Part of the DevComponents DotNetBar stand-in (no DotNetBar type): the flow panel that shows a list of items' views,
// used by RibbonBar, ItemContainer and the other item hosts.
using System.Collections.Generic;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    [System.ComponentModel.ToolboxItem(false)]
    internal class ItemPanel : FlowLayoutPanel
    {
        public ItemPanel()
        {
            WrapContents = false;
            Margin = new System.Windows.Forms.Padding(0);
            Padding = new System.Windows.Forms.Padding(1);
        }

        /// <summary>Shows exactly the views of the given items, in their order.</summary>
        public void ShowItems(IEnumerable<BaseItem> items)
        {
            SuspendLayout();
            Controls.Clear();
            foreach (BaseItem i in items) Controls.Add(i.View);
            ResumeLayout(true);
        }
    }
}
