// Stand-in for DevComponents.DotNetBar.Metro.ColorTables.MetroColorGeneratorParameters (DevComponents DotNetBar Metro): the two
// base colours of the Metro look.
using System.Drawing;

namespace DevComponents.DotNetBar.Metro.ColorTables
{
    public struct MetroColorGeneratorParameters
    {
        public MetroColorGeneratorParameters(Color canvasColor, Color baseColor)
        {
            CanvasColor = canvasColor;
            BaseColor = baseColor;
        }

        public Color CanvasColor { get; set; }
        public Color BaseColor { get; set; }
    }
}
