// Stand-in for EO.Pdf.HtmlToPdfOptions (EO.Pdf): page size and output area in inches, zoom, and how long
// to let the page load before it is printed.
using System.Drawing;

namespace EO.Pdf
{
    public class HtmlToPdfOptions
    {
        public SizeF PageSize { get; set; } = new SizeF(8.5f, 11f);

        public RectangleF OutputArea { get; set; } = new RectangleF(1f, 1f, 6.5f, 9f);

        public float ZoomLevel { get; set; } = 1f;

        /// <summary>Milliseconds the page is given to load (scripts, charts) before it is printed.</summary>
        public int MinLoadWaitTime { get; set; }
    }
}
