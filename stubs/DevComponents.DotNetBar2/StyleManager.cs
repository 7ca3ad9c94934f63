// Stand-in for DevComponents.DotNetBar.StyleManager (DevComponents DotNetBar): the application-wide style settings; kept, not drawn.
using System.ComponentModel;
using System.Drawing;

namespace DevComponents.DotNetBar
{
    public class StyleManager : Component
    {
        public StyleManager() { }

        public StyleManager(IContainer container) { container?.Add(this); }

        public eStyle ManagerStyle { get; set; }
        public Color ManagerColorTint { get; set; }
        public Metro.ColorTables.MetroColorGeneratorParameters MetroColorParameters { get; set; }
    }
}
