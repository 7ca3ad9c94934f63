// Stand-in for EO.Pdf.PdfBookmarkCollection (EO.Pdf): the bookmarks of a document or of a parent bookmark.
using System.Collections.ObjectModel;

namespace EO.Pdf
{
    public class PdfBookmarkCollection : Collection<PdfBookmark>
    {
    }
}
