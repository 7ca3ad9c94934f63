// Stand-in for DevComponents.DotNetBar.Rendering.SuperTabItemStateColorTable (DevComponents DotNetBar): the border colours of a
// tab in one state.
using System.Drawing;

namespace DevComponents.DotNetBar.Rendering
{
    public class SuperTabItemStateColorTable
    {
        public Color InnerBorder { get; set; } = Color.Empty;
        public Color OuterBorder { get; set; } = Color.Empty;
    }
}
