// Stand-in for DevExpress.XtraBars.Docking2010.Views.Tabbed.Document (DevExpress): a document shown as a tab.
using System.ComponentModel;

namespace DevExpress.XtraBars.Docking2010.Views.Tabbed
{
    [ToolboxItem(false)]
    public class Document : BaseDocument
    {
        public Document()
        {
        }

        public Document(IContainer container) : base(container)
        {
        }
    }
}
