// Stand-in for DevExpress.XtraBars.Docking2010.BaseViewCollection (DevExpress): the views a DocumentManager holds.
using System.Collections.ObjectModel;
using DevExpress.XtraBars.Docking2010.Views;

namespace DevExpress.XtraBars.Docking2010
{
    public class BaseViewCollection : Collection<BaseView>
    {
        public void AddRange(BaseView[] views)
        {
            foreach (BaseView v in views) Add(v);
        }
    }
}
