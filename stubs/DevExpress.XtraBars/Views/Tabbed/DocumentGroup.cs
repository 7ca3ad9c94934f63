// Stand-in for DevExpress.XtraBars.Docking2010.Views.Tabbed.DocumentGroup (DevExpress): the documents that share one tab strip.
using System.ComponentModel;

namespace DevExpress.XtraBars.Docking2010.Views.Tabbed
{
    [ToolboxItem(false)]
    public class DocumentGroup : Component, ISupportInitialize
    {
        public DocumentGroup()
        {
        }

        public DocumentGroup(IContainer container) : this()
        {
            container?.Add(this);
        }

        public DocumentCollection Items { get; } = new DocumentCollection();

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }
    }
}
