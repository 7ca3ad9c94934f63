// Stand-in for EO.Pdf.PdfBookmark (EO.Pdf): an outline entry with its destination and child entries.
namespace EO.Pdf
{
    public class PdfBookmark
    {
        public PdfBookmark(string text)
        {
            Text = text;
        }

        public string Text { get; set; }

        public PdfDestination Destination { get; set; }

        public PdfBookmarkCollection ChildNodes { get; } = new PdfBookmarkCollection();
    }
}
