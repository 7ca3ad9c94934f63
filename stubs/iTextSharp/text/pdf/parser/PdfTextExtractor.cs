// Stand-in for iTextSharp.text.pdf.parser.PdfTextExtractor (iTextSharp 5): the text of one page (numbered
// from 1), put together by the given strategy.
namespace iTextSharp.text.pdf.parser
{
    public static class PdfTextExtractor
    {
        public static string GetTextFromPage(PdfReader reader, int pageNumber, ITextExtractionStrategy strategy)
        {
            return strategy.GetResultantText(reader.Document.GetPage(pageNumber));
        }
    }
}
