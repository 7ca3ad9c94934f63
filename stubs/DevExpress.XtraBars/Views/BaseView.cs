// Stand-in for DevExpress.XtraBars.Docking2010.Views.BaseView (DevExpress): a way of showing a DocumentManager's documents.
// The stand-in shows them as the pages of a TabControl in the manager's container; a document's control comes from
// QueryControl the first time its page is needed.
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace DevExpress.XtraBars.Docking2010.Views
{
    [ToolboxItem(false)]
    public abstract class BaseView : Component, ISupportInitialize
    {
        private TabControl _tabs;

        protected BaseView()
        {
        }

        protected BaseView(IContainer container) : this()
        {
            container?.Add(this);
        }

        public event QueryControlEventHandler QueryControl;

        public BaseDocumentCollection Documents { get; } = new BaseDocumentCollection();

        public BaseDocumentDefaultProperties DocumentProperties { get; } = new BaseDocumentDefaultProperties();

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        /// <summary>Brings the page of the document whose control is the given control to the front.</summary>
        public void ActivateDocument(Control control)
        {
            if (_tabs == null) return;
            for (int i = 0; i < Documents.Count; i++)
            {
                EnsureControl(i);
                if (Documents[i].Control == control)
                {
                    _tabs.SelectedIndex = i;
                    return;
                }
            }
        }

        internal void AttachHost(Control host)
        {
            if (_tabs != null && _tabs.Parent == host) return;
            _tabs?.Dispose();
            _tabs = new TabControl { Dock = DockStyle.Fill };
            foreach (BaseDocument doc in Documents)
                _tabs.TabPages.Add(new TabPage(doc.Caption ?? ""));
            _tabs.SelectedIndexChanged += (s, e) => EnsureControl(_tabs.SelectedIndex);
            _tabs.HandleCreated += (s, e) => EnsureControl(_tabs.SelectedIndex);
            host.Controls.Add(_tabs);
        }

        internal void RefreshHost()
        {
            if (_tabs == null) return;
            EnsureControl(_tabs.SelectedIndex);
            _tabs.Invalidate(true);
        }

        /// <summary>Asks QueryControl for the document's control if it has none yet and puts it on the document's page.</summary>
        private void EnsureControl(int index)
        {
            if (index < 0 || index >= Documents.Count || index >= _tabs.TabPages.Count) return;
            BaseDocument doc = Documents[index];
            if (doc.Control == null)
            {
                var e = new QueryControlEventArgs(doc);
                QueryControl?.Invoke(this, e);
                doc.Control = e.Control;
            }
            TabPage page = _tabs.TabPages[index];
            if (doc.Control != null && doc.Control.Parent != page)
            {
                doc.Control.Dock = DockStyle.Fill;
                page.Controls.Add(doc.Control);
            }
        }
    }
}
