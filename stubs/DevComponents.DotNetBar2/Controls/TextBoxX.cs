// Stand-in for DevComponents.DotNetBar.Controls.TextBoxX (DevComponents DotNetBar): a System.Windows.Forms.TextBox with a
// watermark (shown while empty and unfocused), a border style and the custom-button settings the designers set.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class TextBoxX : TextBox
    {
        private const int WM_PAINT = 0x000F;
        private string _watermarkText = "";

        public ElementStyle Border { get; } = new ElementStyle();
        /// <summary>
        /// DisabledBackColor is only stored here, so a disabled box keeps the system look, whereas
        /// DotNetBar paints it with this colour.
        /// </summary>
        public Color DisabledBackColor { get; set; } = Color.Empty;
        public bool PreventEnterBeep { get; set; }
        public Color WatermarkColor { get; set; } = SystemColors.GrayText;
        public InputButtonSettings ButtonCustom { get; } = new InputButtonSettings();
        public InputButtonSettings ButtonCustom2 { get; } = new InputButtonSettings();

        public string WatermarkText
        {
            get => _watermarkText;
            set { _watermarkText = value ?? ""; Invalidate(); }
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            if (PreventEnterBeep && e.KeyChar == '\r') e.Handled = true;
            base.OnKeyPress(e);
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
            if (m.Msg == WM_PAINT && _watermarkText.Length > 0 && TextLength == 0 && !Focused)
            {
                using (Graphics g = CreateGraphics())
                    TextRenderer.DrawText(g, _watermarkText, Font, ClientRectangle, WatermarkColor, TextFormatFlags.Left | TextFormatFlags.VerticalCenter);
            }
        }
    }
}
