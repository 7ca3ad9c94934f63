// Stand-in for DevExpress.XtraBars.Docking2010.Views.QueryControlEventArgs (DevExpress): asks for the control of a document;
// the handler sets Control.
using System;
using System.Windows.Forms;

namespace DevExpress.XtraBars.Docking2010.Views
{
    public class QueryControlEventArgs : EventArgs
    {
        public QueryControlEventArgs(BaseDocument document)
        {
            Document = document;
        }

        public BaseDocument Document { get; }
        public Control Control { get; set; }
    }
}
