// Stand-in for DevExpress.XtraBars.Docking2010.Views.BaseDocumentCollection (DevExpress): the documents of a view.
using System.Collections.ObjectModel;

namespace DevExpress.XtraBars.Docking2010.Views
{
    public class BaseDocumentCollection : Collection<BaseDocument>
    {
        public void AddRange(BaseDocument[] documents)
        {
            foreach (BaseDocument d in documents) Add(d);
        }
    }
}
