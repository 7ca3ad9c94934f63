// Stand-in for EO.Pdf.PdfDestination (EO.Pdf): the page a bookmark leads to.
namespace EO.Pdf
{
    public class PdfDestination
    {
        public PdfDestination(PdfPage page, PdfDestFitMode fitMode)
        {
            Page = page;
            FitMode = fitMode;
        }

        public PdfPage Page { get; }

        public PdfDestFitMode FitMode { get; }
    }
}
