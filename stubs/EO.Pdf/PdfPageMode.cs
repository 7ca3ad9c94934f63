// Stand-in for EO.Pdf.PdfPageMode (EO.Pdf): how a viewer opens the document.
namespace EO.Pdf
{
    public enum PdfPageMode
    {
        Default,
        OpenOutlines
    }
}
