// Stand-in for DevComponents.Editors.IntegerInput (DevComponents DotNetBar Editors): a whole-number input between MinValue and
// MaxValue, shown as a System.Windows.Forms.NumericUpDown; ValueChanged follows the input.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.Editors
{
    public class IntegerInput : NumericUpDown
    {
        public IntegerInput()
        {
            DecimalPlaces = 0;
            Minimum = int.MinValue;
            Maximum = int.MaxValue;
        }

        public new int Value
        {
            get => (int)base.Value;
            set => base.Value = Math.Max(Minimum, Math.Min(Maximum, value));
        }

        public int MinValue { get => (int)Minimum; set => Minimum = value; }
        public int MaxValue { get => (int)Maximum; set => Maximum = value; }
        /// <summary>
        /// ShowUpDown is only stored; the NumericUpDown always shows its spin buttons, where
        /// DotNetBar shows them only when this is true.
        /// </summary>
        public bool ShowUpDown { get; set; }
        public new int Increment { get => (int)base.Increment; set => base.Increment = value; }
        public DevComponents.DotNetBar.ElementStyle BackgroundStyle { get; } = new DevComponents.DotNetBar.ElementStyle();
        public DevComponents.DotNetBar.InputButtonSettings ButtonFreeText { get; } = new DevComponents.DotNetBar.InputButtonSettings();
        public DevComponents.DotNetBar.InputButtonSettings ButtonClear { get; } = new DevComponents.DotNetBar.InputButtonSettings();
        public DevComponents.DotNetBar.InputButtonSettings ButtonCustom { get; } = new DevComponents.DotNetBar.InputButtonSettings();
        public Color DisabledBackColor { get; set; }
        public string WatermarkText { get; set; }
    }
}
