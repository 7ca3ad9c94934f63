// Stand-in for DevExpress.XtraBars.Docking2010.Views.Tabbed.DocumentGroupCollection (DevExpress): the groups of a tabbed view.
using System.Collections.ObjectModel;

namespace DevExpress.XtraBars.Docking2010.Views.Tabbed
{
    public class DocumentGroupCollection : Collection<DocumentGroup>
    {
        public void AddRange(DocumentGroup[] groups)
        {
            foreach (DocumentGroup g in groups) Add(g);
        }
    }
}
