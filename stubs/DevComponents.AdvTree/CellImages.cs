// Stand-in for DevComponents.AdvTree.CellImages (DevComponents AdvTree): the images a cell shows.
using System.ComponentModel;
using System.Drawing;

namespace DevComponents.AdvTree
{
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class CellImages
    {
        private readonly Cell _cell;

        public CellImages(Cell cell)
        {
            _cell = cell;
        }

        public Image Image { get; set; }
        public Image ImageExpanded { get; set; }
        public int ImageIndex { get; set; } = -1;

        /// <summary>The image to draw for the cell in its node's current state.</summary>
        internal Image Current(bool expanded)
        {
            if (expanded && ImageExpanded != null) return ImageExpanded;
            return Image;
        }
    }
}
