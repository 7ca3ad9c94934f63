// Stand-in for DevExpress.XtraBars.Docking2010.Views.BaseDocument (DevExpress): one document of a view: its caption, the
// name of the control it shows (ControlName, handed to QueryControl) and that control.
using System.ComponentModel;
using System.Windows.Forms;

namespace DevExpress.XtraBars.Docking2010.Views
{
    [ToolboxItem(false)]
    public abstract class BaseDocument : Component, ISupportInitialize
    {
        protected BaseDocument()
        {
        }

        protected BaseDocument(IContainer container) : this()
        {
            container?.Add(this);
        }

        public string Caption { get; set; }
        public string ControlName { get; set; }
        public Control Control { get; internal set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }
    }
}
