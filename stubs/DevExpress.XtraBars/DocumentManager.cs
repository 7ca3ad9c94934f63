// Stand-in for DevExpress.XtraBars.Docking2010.DocumentManager (DevExpress): hosts the documents of its View inside its
// ContainerControl. The stand-in shows a TabbedView as a TabControl, one page per document, and asks the view's
// QueryControl for a document's control the first time its page is needed.
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.XtraBars.Docking2010.Views;

namespace DevExpress.XtraBars.Docking2010
{
    [ToolboxItem(false)]
    public class DocumentManager : Component, ISupportInitialize
    {
        private ContainerControl _containerControl;
        private BaseView _view;
        private bool _initializing;

        public DocumentManager()
        {
        }

        public DocumentManager(IContainer container) : this()
        {
            container?.Add(this);
        }

        public BaseViewCollection ViewCollection { get; } = new BaseViewCollection();

        /// <summary>The view that shows the documents.</summary>
        public BaseView View
        {
            get => _view;
            set
            {
                _view = value;
                Attach();
            }
        }

        /// <summary>The form or user control the documents are shown in.</summary>
        public ContainerControl ContainerControl
        {
            get => _containerControl;
            set
            {
                _containerControl = value;
                Attach();
            }
        }

        public void BeginInit() => _initializing = true;

        public void EndInit()
        {
            _initializing = false;
            Attach();
        }

        /// <summary>Redraws the documents, asking first for the control of the shown document where it has none.</summary>
        public void Invalidate()
        {
            _view?.RefreshHost();
        }

        private void Attach()
        {
            if (_initializing || _view == null || _containerControl == null) return;
            _view.AttachHost(_containerControl);
        }
    }
}
