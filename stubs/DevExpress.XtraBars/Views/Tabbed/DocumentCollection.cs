// Stand-in for DevExpress.XtraBars.Docking2010.Views.Tabbed.DocumentCollection (DevExpress): the documents of a group.
using System.Collections.ObjectModel;

namespace DevExpress.XtraBars.Docking2010.Views.Tabbed
{
    public class DocumentCollection : Collection<Document>
    {
        public void AddRange(Document[] documents)
        {
            foreach (Document d in documents) Add(d);
        }
    }
}
