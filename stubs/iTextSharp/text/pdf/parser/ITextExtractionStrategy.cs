// Stand-in for iTextSharp.text.pdf.parser.ITextExtractionStrategy (iTextSharp 5): how a page's text is
// put together. The text comes from PdfPig.
using UglyToad.PdfPig.Content;

namespace iTextSharp.text.pdf.parser
{
    public interface ITextExtractionStrategy
    {
        string GetResultantText(Page page);
    }
}
