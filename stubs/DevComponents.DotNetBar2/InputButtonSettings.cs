// Stand-in for DevComponents.DotNetBar.InputButtonSettings (DevComponents DotNetBar): settings of a text box's extra buttons.
using System.Drawing;

namespace DevComponents.DotNetBar
{
    public class InputButtonSettings
    {
        public bool Visible { get; set; }
        public bool Enabled { get; set; } = true;
        public string Text { get; set; } = "";
        public string Tooltip { get; set; } = "";
        public Image Image { get; set; }
        public eShortcut Shortcut { get; set; }
    }
}
