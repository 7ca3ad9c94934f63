// Stand-in for iTextSharp.text.pdf.PdfReader (iTextSharp 5, not served for net48; the served
// iTextSharp.LGPLv2.Core has no text extraction). Opens the PDF with PdfPig.
using UglyToad.PdfPig;

namespace iTextSharp.text.pdf
{
    public class PdfReader : IDisposable
    {
        public PdfReader(string filename)
        {
            Document = PdfDocument.Open(filename);
        }

        internal PdfDocument Document { get; private set; }

        /// <summary>Number of pages; pages are numbered from 1.</summary>
        public int NumberOfPages => Document.NumberOfPages;

        public void Close()
        {
            Document?.Dispose();
            Document = null;
        }

        public void Dispose() => Close();
    }
}
