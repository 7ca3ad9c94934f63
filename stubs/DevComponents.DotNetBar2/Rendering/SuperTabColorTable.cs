// Stand-in for DevComponents.DotNetBar.Rendering.SuperTabColorTable (DevComponents DotNetBar): colours of a SuperTabControl's strip.
using System.Drawing;

namespace DevComponents.DotNetBar.Rendering
{
    public class SuperTabColorTable
    {
        public Color SelectionMarker { get; set; } = Color.Empty;
        public Color InnerBorder { get; set; } = Color.Empty;
        public Color OuterBorder { get; set; } = Color.Empty;
    }
}
