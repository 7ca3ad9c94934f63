// Stand-in for DevComponents.DotNetBar.CheckBoxItem (DevComponents DotNetBar): an item shown as a check box. Ticking it in the
// view sets Checked and raises CheckedChanged; CheckedBindable is Checked for data binding (CheckedBindableChanged).
using System;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class CheckBoxItem : BaseItem
    {
        private bool _checked;
        private bool _updating;

        public CheckBoxItem() { }

        public CheckBoxItem(string name) { Name = name; }

        public CheckBoxItem(string name, string text) { Name = name; Text = text; }

        public event CheckBoxChangeEventHandler CheckedChanged;
        public event EventHandler CheckedBindableChanged;

        public eCheckBoxPosition CheckBoxPosition { get; set; }

        public bool Checked
        {
            get => _checked;
            set => SetChecked(value, eEventSource.Code);
        }

        public bool CheckedBindable
        {
            get => Checked;
            set => Checked = value;
        }

        /// <summary>
        /// Only two states are kept here: Indeterminate is stored as checked and never read back,
        /// unlike DotNetBar's CheckBoxItem, which can hold all three states.
        /// </summary>
        public CheckState CheckState
        {
            get => _checked ? CheckState.Checked : CheckState.Unchecked;
            set => Checked = value != CheckState.Unchecked;
        }

        private void SetChecked(bool value, eEventSource source)
        {
            if (_checked == value) return;
            _checked = value;
            if (HasView && !_updating) UpdateView(View);
            OnCheckedChanged(new CheckBoxChangeEventArgs(this, source));
            CheckedBindableChanged?.Invoke(this, EventArgs.Empty);
        }

        protected virtual void OnCheckedChanged(CheckBoxChangeEventArgs e) => CheckedChanged?.Invoke(this, e);

        protected override Control CreateView()
        {
            var c = new CheckBox { AutoSize = true, Margin = new System.Windows.Forms.Padding(2) };
            c.CheckedChanged += (s, e) =>
            {
                if (_updating) return;
                _updating = true;
                try { SetChecked(c.Checked, eEventSource.Mouse); } finally { _updating = false; }
            };
            c.Click += (s, e) => RaiseClick();
            return c;
        }

        protected override void UpdateView(Control view)
        {
            var c = (CheckBox)view;
            _updating = true;
            try
            {
                c.Text = Text;
                c.Checked = _checked;
                c.CheckAlign = CheckBoxPosition == eCheckBoxPosition.Right ? System.Drawing.ContentAlignment.MiddleRight : System.Drawing.ContentAlignment.MiddleLeft;
            }
            finally { _updating = false; }
        }
    }
}
