// Stand-in for DevComponents.DotNetBar.BaseItem (DevComponents DotNetBar): the base of every bar item. An item keeps what is set
// on it, holds its sub-items, and shows itself as a plain Windows Forms control (its view) inside the bar or container that holds it.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    [ToolboxItem(false), DesignTimeVisible(false)]
    public class BaseItem : Component, IBindableComponent
    {
        private ControlBindingsCollection _bindings;
        private BindingContext _bindingContext;

        private string _text = "";
        private bool _visible = true;
        private bool _enabled = true;
        private string _tooltip = "";
        private Control _view;
        private System.Windows.Forms.Padding? _margin;

        public BaseItem()
        {
            SubItems = new SubItemsCollection(this);
        }

        public event EventHandler Click;
        public event EventHandler TextChanged;
        public event EventHandler VisibleChanged;

        /// <summary>Bindings of the item's properties (e.g. CheckedBindable, Text, Value) to a data source.</summary>
        public ControlBindingsCollection DataBindings => _bindings ??= new ControlBindingsCollection(this);

        public BindingContext BindingContext
        {
            get => _bindingContext ??= new BindingContext();
            set => _bindingContext = value;
        }

        public string Name { get; set; } = "";
        public object Tag { get; set; }
        public bool GlobalItem { get; set; } = true;
        public AccessibleRole AccessibleRole { get; set; }
        public string AccessibleName { get; set; }
        public string AccessibleDescription { get; set; }
        public eItemAlignment ItemAlignment { get; set; }
        public bool Stretch { get; set; }

        /// <summary>Space around the item's view.</summary>
        public System.Windows.Forms.Padding Margin
        {
            get => _margin ?? System.Windows.Forms.Padding.Empty;
            set { _margin = value; if (_view != null) _view.Margin = value; }
        }
        public bool Expanded { get; set; }
        public Cursor Cursor { get; set; }
        public SubItemsCollection SubItems { get; }
        public BaseItem Parent { get; internal set; }

        public virtual string Text
        {
            get => _text;
            set
            {
                _text = value ?? "";
                if (_view != null) UpdateView(_view);
                TextChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public bool Visible
        {
            get => _visible;
            set
            {
                if (_visible == value) return;
                _visible = value;
                if (_view != null) _view.Visible = value;
                VisibleChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public bool Enabled
        {
            get => _enabled;
            set { _enabled = value; if (_view != null) _view.Enabled = value; }
        }

        public string Tooltip
        {
            get => _tooltip;
            set { _tooltip = value ?? ""; }
        }


        /// <summary>The control this item shows itself as; made on first use.</summary>
        protected internal Control View
        {
            get
            {
                if (_view == null)
                {
                    _view = CreateView();
                    _view.Visible = _visible;
                    _view.Enabled = _enabled;
                    if (_margin.HasValue) _view.Margin = _margin.Value;
                    UpdateView(_view);
                }
                return _view;
            }
        }

        internal bool HasView => _view != null;

        /// <summary>Makes the control that shows the item; a plain item shows its text.</summary>
        protected virtual Control CreateView()
        {
            var l = new Label { AutoSize = true, Margin = new System.Windows.Forms.Padding(2) };
            return l;
        }

        /// <summary>Writes the item's values into its view.</summary>
        protected virtual void UpdateView(Control view)
        {
            view.Text = Text;
        }

        /// <summary>Called by the collection when sub-items change; containers lay out again.</summary>
        protected internal virtual void OnSubItemsChanged() { }

        public void RaiseClick() => OnClick(EventArgs.Empty);

        protected virtual void OnClick(EventArgs e) => Click?.Invoke(this, e);

        public void Refresh()
        {
            if (_view != null) { UpdateView(_view); _view.Refresh(); }
        }

        public void Invalidate() => _view?.Invalidate();


        public override string ToString() => string.IsNullOrEmpty(Name) ? Text : Name;

        protected override void Dispose(bool disposing)
        {
            if (disposing && _view != null && !_view.IsDisposed) _view.Dispose();
            base.Dispose(disposing);
        }
    }
}
