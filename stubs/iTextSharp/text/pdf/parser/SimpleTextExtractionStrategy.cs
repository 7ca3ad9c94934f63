// Stand-in for iTextSharp.text.pdf.parser.SimpleTextExtractionStrategy (iTextSharp 5): the page's text in
// the order the content stream draws it, a line break where the baseline changes and a space where
// words stand apart. The text is handed on to PdfPig's content-order extractor.
using UglyToad.PdfPig.Content;
using UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor;

namespace iTextSharp.text.pdf.parser
{
    public class SimpleTextExtractionStrategy : ITextExtractionStrategy
    {
        public string GetResultantText(Page page) => ContentOrderTextExtractor.GetText(page).Replace("\r\n", "\n");
    }
}
