// Stand-in for EO.Pdf.HtmlToPdfException (EO.Pdf): an HTML to PDF conversion failed.
namespace EO.Pdf
{
    public class HtmlToPdfException : Exception
    {
        public HtmlToPdfException(string message) : base(message)
        {
        }
    }
}
