// Stand-in for DevExpress.XtraBars.Docking2010.Views.Tabbed.DockingContainerCollection (DevExpress): the child containers.
using System.Collections.ObjectModel;

namespace DevExpress.XtraBars.Docking2010.Views.Tabbed
{
    public class DockingContainerCollection : Collection<DockingContainer>
    {
        public void AddRange(DockingContainer[] containers)
        {
            foreach (DockingContainer c in containers) Add(c);
        }
    }
}
