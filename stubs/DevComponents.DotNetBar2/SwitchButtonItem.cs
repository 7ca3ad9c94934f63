// Stand-in for DevComponents.DotNetBar.SwitchButtonItem (DevComponents DotNetBar): an on/off item shown as a check box labelled
// with OnText/OffText; switching it sets Value and raises ValueChanged.
using System;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class SwitchButtonItem : BaseItem
    {
        private bool _value;
        private bool _updating;

        public event EventHandler ValueChanged;

        public string OnText { get; set; } = "ON";
        public string OffText { get; set; } = "OFF";

        public bool Value
        {
            get => _value;
            set
            {
                if (_value == value) return;
                _value = value;
                if (HasView) UpdateView(View);
                ValueChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        protected override Control CreateView()
        {
            var c = new CheckBox { AutoSize = true, Appearance = Appearance.Button, Margin = new System.Windows.Forms.Padding(2) };
            c.CheckedChanged += (s, e) => { if (!_updating) Value = c.Checked; };
            return c;
        }

        protected override void UpdateView(Control view)
        {
            var c = (CheckBox)view;
            _updating = true;
            try
            {
                c.Checked = _value;
                c.Text = (string.IsNullOrEmpty(Text) ? "" : Text + ": ") + (_value ? OnText : OffText);
            }
            finally { _updating = false; }
        }
    }
}
