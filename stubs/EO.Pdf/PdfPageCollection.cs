// Stand-in for EO.Pdf.PdfPageCollection (EO.Pdf): the pages of a PdfDocument.
using System.Collections.ObjectModel;

namespace EO.Pdf
{
    public class PdfPageCollection : Collection<PdfPage>
    {
    }
}
