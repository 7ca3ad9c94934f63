// Stand-in for DevExpress.XtraBars.Docking2010.Views.Tabbed.DockingContainer (DevExpress): a node of a tabbed view's layout,
// holding a document group (Element) or further containers (Nodes).
namespace DevExpress.XtraBars.Docking2010.Views.Tabbed
{
    public class DockingContainer
    {
        public object Element { get; set; }

        public DockingContainerCollection Nodes { get; } = new DockingContainerCollection();
    }
}
