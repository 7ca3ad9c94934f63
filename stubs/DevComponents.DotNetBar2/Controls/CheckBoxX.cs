// Stand-in for DevComponents.DotNetBar.Controls.CheckBoxX (DevComponents DotNetBar): a System.Windows.Forms.CheckBox with the
// DotNetBar style settings; CheckedBindable is Checked for data binding.
using System;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class CheckBoxX : CheckBox
    {
        public CheckBoxX()
        {
            CheckedChanged += (s, e) => CheckedChangedBindable?.Invoke(this, EventArgs.Empty);
        }

        public event EventHandler CheckedChangedBindable;

        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public eDotNetBarStyle Style { get; set; }
        public eCheckBoxPosition CheckBoxPosition { get; set; }
        public bool CheckedBindable { get => Checked; set => Checked = value; }
    }
}
