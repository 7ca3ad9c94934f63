// Stand-in for DevComponents.DotNetBar.LinearGradientColorTable (DevComponents DotNetBar): a gradient's start and end colours.
using System.Drawing;

namespace DevComponents.DotNetBar
{
    public class LinearGradientColorTable
    {
        public LinearGradientColorTable(Color start, Color end)
        {
            Start = start;
            End = end;
        }

        public Color Start { get; set; }
        public Color End { get; set; }
    }
}
