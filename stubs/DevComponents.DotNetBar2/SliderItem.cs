// Stand-in for DevComponents.DotNetBar.SliderItem (DevComponents DotNetBar): an item shown as a slider with its label; moving it
// sets Value and raises ValueChanging and ValueChanged.
using System;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class SliderItem : BaseItem
    {
        private readonly TrackBar _track = new TrackBar { AutoSize = false, Height = 24, Width = 120, TickStyle = TickStyle.None, Minimum = 0, Maximum = 100 };
        private bool _updating;
        private bool _labelVisible = true;
        private int _labelWidth = 38;

        public SliderItem()
        {
            _track.ValueChanged += (s, e) =>
            {
                if (_updating) return;
                var args = new CancelIntValueEventArgs { NewValue = _track.Value, EventSource = eEventSource.Mouse };
                // The track's value has already changed when ValueChanging is raised, and nothing
                // reads the handler's answer back, so a handler cannot cancel or alter the move,
                // unlike DotNetBar, whose ValueChanging comes first and can cancel it.
                ValueChanging?.Invoke(this, args);
                OnValueChanged();
            };
        }

        public event CancelIntValueEventHandler ValueChanging;
        public event EventHandler ValueChanged;

        public int Value
        {
            get => _track.Value;
            set
            {
                int v = Math.Max(_track.Minimum, Math.Min(_track.Maximum, value));
                if (v == _track.Value) return;
                _updating = true;
                try { _track.Value = v; } finally { _updating = false; }
                OnValueChanged();
            }
        }

        public int Minimum { get => _track.Minimum; set => _track.Minimum = value; }
        public int Maximum { get => _track.Maximum; set => _track.Maximum = value; }
        public int Step { get => _track.SmallChange; set => _track.SmallChange = value; }
        public int Width { get => _track.Width; set => _track.Width = value; }
        public bool LabelVisible { get => _labelVisible; set { _labelVisible = value; if (HasView) UpdateView(View); } }
        public int LabelWidth { get => _labelWidth; set { _labelWidth = value; if (HasView) UpdateView(View); } }

        private void OnValueChanged()
        {
            ValueChanged?.Invoke(this, EventArgs.Empty);
        }

        protected override Control CreateView()
        {
            var p = new FlowLayoutPanel { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, WrapContents = false, Margin = new System.Windows.Forms.Padding(1) };
            p.Controls.Add(new Label { AutoSize = false, Height = 20, Margin = new System.Windows.Forms.Padding(2, 4, 2, 2) });
            p.Controls.Add(_track);
            return p;
        }

        protected override void UpdateView(Control view)
        {
            var l = view.Controls[0];
            l.Text = Text;
            l.Width = _labelWidth;
            l.Visible = _labelVisible;
        }
    }
}
