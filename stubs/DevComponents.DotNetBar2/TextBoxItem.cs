// Stand-in for DevComponents.DotNetBar.TextBoxItem (DevComponents DotNetBar): an item shown as a text box (with its caption
// beside it). Typing sets Text and raises TextChanged, so a binding on "Text" follows the input.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class TextBoxItem : BaseItem
    {
        private readonly Controls.TextBoxX _textBox = new Controls.TextBoxX { Width = 64, Margin = new System.Windows.Forms.Padding(1) };
        private string _caption = "";
        private bool _updating;

        public TextBoxItem()
        {
            _textBox.TextChanged += (s, e) => { if (!_updating) base.Text = _textBox.Text; };
            _textBox.KeyUp += (s, e) => KeyUp?.Invoke(this, e);
            _textBox.KeyDown += (s, e) => KeyDown?.Invoke(this, e);
            _textBox.KeyPress += (s, e) => KeyPress?.Invoke(this, e);
        }

        public TextBoxItem(string name) : this() { Name = name; }

        public TextBoxItem(string name, string text) : this() { Name = name; Text = text; }

        public TextBoxItem(IContainer container) : this() { container?.Add(this); }

        public event KeyEventHandler KeyUp;
        public event KeyEventHandler KeyDown;
        public event KeyPressEventHandler KeyPress;

        /// <summary>The text box the item shows.</summary>
        public Controls.TextBoxX TextBox => _textBox;

        public override string Text
        {
            get => base.Text;
            set
            {
                _updating = true;
                try { _textBox.Text = value ?? ""; } finally { _updating = false; }
                base.Text = value;
            }
        }

        public string ControlText { get => Text; set => Text = value; }

        /// <summary>Takes the input focus away from the text box (to the control that shows it).</summary>
        public void ReleaseFocus()
        {
            if (_textBox.Focused) _textBox.Parent?.Focus();
        }

        public string Caption
        {
            get => _caption;
            set { _caption = value ?? ""; if (HasView) UpdateView(View); }
        }

        public int TextBoxWidth { get => _textBox.Width; set => _textBox.Width = value; }
        public HorizontalAlignment TextAlign { get => _textBox.TextAlign; set => _textBox.TextAlign = value; }
        public Color WatermarkColor { get => _textBox.WatermarkColor; set => _textBox.WatermarkColor = value; }
        public string WatermarkText { get => _textBox.WatermarkText; set => _textBox.WatermarkText = value; }
        public string SelectedText { get => _textBox.SelectedText; set => _textBox.SelectedText = value; }
        public int SelectionStart { get => _textBox.SelectionStart; set => _textBox.SelectionStart = value; }
        public InputButtonSettings ButtonCustom => _textBox.ButtonCustom;
        public InputButtonSettings ButtonCustom2 => _textBox.ButtonCustom2;

        protected override Control CreateView()
        {
            var p = new FlowLayoutPanel { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, WrapContents = false, Margin = new System.Windows.Forms.Padding(1) };
            var caption = new Label { AutoSize = true, Margin = new System.Windows.Forms.Padding(2, 4, 2, 2) };
            p.Controls.Add(caption);
            p.Controls.Add(_textBox);
            return p;
        }

        protected override void UpdateView(Control view)
        {
            var caption = view.Controls[0];
            caption.Text = _caption;
            caption.Visible = _caption.Length > 0;
        }
    }
}
