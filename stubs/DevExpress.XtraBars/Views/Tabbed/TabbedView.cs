// Stand-in for DevExpress.XtraBars.Docking2010.Views.Tabbed.TabbedView (DevExpress): shows the documents as tabs.
using System.ComponentModel;
using DevExpress.Utils;

namespace DevExpress.XtraBars.Docking2010.Views.Tabbed
{
    [ToolboxItem(false)]
    public class TabbedView : BaseView
    {
        public TabbedView()
        {
        }

        public TabbedView(IContainer container) : base(container)
        {
        }

        public DocumentGroupCollection DocumentGroups { get; } = new DocumentGroupCollection();

        public DockingContainer RootContainer { get; } = new DockingContainer();

        public DefaultBoolean EnableFreeLayoutMode { get; set; } = DefaultBoolean.Default;
    }
}
