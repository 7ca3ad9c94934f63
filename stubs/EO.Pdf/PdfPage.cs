// Stand-in for EO.Pdf.PdfPage (EO.Pdf): one page of a PdfDocument, kept as the PDF file it comes from
// and its index there until the document is saved.
namespace EO.Pdf
{
    public class PdfPage
    {
        internal PdfPage(byte[] source, int sourceIndex)
        {
            Source = source;
            SourceIndex = sourceIndex;
        }

        internal byte[] Source { get; }

        internal int SourceIndex { get; }
    }
}
