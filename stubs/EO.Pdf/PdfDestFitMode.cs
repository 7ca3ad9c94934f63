// Stand-in for EO.Pdf.PdfDestFitMode (EO.Pdf): how a viewer shows the page a bookmark leads to.
namespace EO.Pdf
{
    public enum PdfDestFitMode
    {
        Fit
    }
}
