// Stand-in for EO.Pdf.PdfDocument (EO.Pdf): pages and bookmarks that can be merged, split, cloned and
// saved. Loading, page import and writing the file with its outline are handed on to PDFsharp.
using System.IO;
using SharpDocument = PdfSharp.Pdf.PdfDocument;
using SharpOutlineCollection = PdfSharp.Pdf.PdfOutlineCollection;
using SharpPage = PdfSharp.Pdf.PdfPage;
using SharpReader = PdfSharp.Pdf.IO.PdfReader;
using SharpOpenMode = PdfSharp.Pdf.IO.PdfDocumentOpenMode;

namespace EO.Pdf
{
    public class PdfDocument
    {
        public PdfDocument()
        {
        }

        public PdfDocument(string fileName)
        {
            AddPages(File.ReadAllBytes(fileName));
        }

        public PdfPageCollection Pages { get; } = new PdfPageCollection();

        public PdfBookmarkCollection Bookmarks { get; } = new PdfBookmarkCollection();

        public PdfPageMode PageMode { get; set; }

        /// <summary>Appends every page of a PDF file's content.</summary>
        internal void AddPages(byte[] pdf)
        {
            int count;
            using (SharpDocument source = SharpReader.Open(new MemoryStream(pdf), SharpOpenMode.Import))
            {
                count = source.PageCount;
            }
            for (int i = 0; i < count; i++)
            {
                Pages.Add(new PdfPage(pdf, i));
            }
        }

        /// <summary>A new document with the pages of all documents in turn, keeping their bookmarks.</summary>
        public static PdfDocument Merge(params PdfDocument[] documents)
        {
            var result = new PdfDocument();
            foreach (PdfDocument document in documents)
            {
                var pageMap = new Dictionary<PdfPage, PdfPage>();
                foreach (PdfPage page in document.Pages)
                {
                    var copy = new PdfPage(page.Source, page.SourceIndex);
                    pageMap[page] = copy;
                    result.Pages.Add(copy);
                }
                foreach (PdfBookmark bookmark in document.Bookmarks)
                {
                    result.Bookmarks.Add(CopyBookmark(bookmark, pageMap));
                }
            }
            return result;
        }

        /// <summary>A new document with <paramref name="count"/> pages from <paramref name="startIndex"/> on.</summary>
        public PdfDocument Clone(int startIndex, int count)
        {
            var result = new PdfDocument();
            for (int i = startIndex; i < startIndex + count; i++)
            {
                result.Pages.Add(new PdfPage(Pages[i].Source, Pages[i].SourceIndex));
            }
            return result;
        }

        /// <summary>Cuts the document before each of the given page indices: n indices give n + 1 documents.</summary>
        public PdfDocument[] Split(params int[] pageIndices)
        {
            var result = new List<PdfDocument>();
            int start = 0;
            foreach (int index in pageIndices.Concat(new[] { Pages.Count }))
            {
                result.Add(Clone(start, index - start));
                start = index;
            }
            return result.ToArray();
        }

        public void Save(string fileName)
        {
            if (Pages.Count == 0)
            {
                // EO saves a document without pages (the report starts its merges from one);
                // PDFsharp refuses to, so the empty document is written as it stands.
                File.WriteAllBytes(fileName, EmptyPdf());
                return;
            }
            using (var output = new SharpDocument())
            {
                var sources = new Dictionary<byte[], SharpDocument>();
                var pageMap = new Dictionary<PdfPage, SharpPage>();
                try
                {
                    foreach (PdfPage page in Pages)
                    {
                        if (!sources.TryGetValue(page.Source, out SharpDocument source))
                        {
                            source = SharpReader.Open(new MemoryStream(page.Source), SharpOpenMode.Import);
                            sources.Add(page.Source, source);
                        }
                        pageMap[page] = output.AddPage(source.Pages[page.SourceIndex]);
                    }
                }
                finally
                {
                    foreach (SharpDocument source in sources.Values)
                    {
                        source.Dispose();
                    }
                }
                AddOutlines(output.Outlines, Bookmarks, pageMap);
                if (PageMode == PdfPageMode.OpenOutlines)
                {
                    output.PageMode = PdfSharp.Pdf.PdfPageMode.UseOutlines;
                }
                output.Save(fileName);
            }
        }

        private static byte[] EmptyPdf()
        {
            string[] objects = { "<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [] /Count 0 >>" };
            var text = new System.Text.StringBuilder("%PDF-1.4\n");
            var offsets = new List<int>();
            for (int i = 0; i < objects.Length; i++)
            {
                offsets.Add(text.Length);
                text.Append(i + 1).Append(" 0 obj\n").Append(objects[i]).Append("\nendobj\n");
            }
            int xref = text.Length;
            text.Append("xref\n0 ").Append(objects.Length + 1).Append("\n0000000000 65535 f \n");
            foreach (int offset in offsets)
            {
                text.Append(offset.ToString("D10")).Append(" 00000 n \n");
            }
            text.Append("trailer\n<< /Size ").Append(objects.Length + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            return System.Text.Encoding.ASCII.GetBytes(text.ToString());
        }

        private static void AddOutlines(SharpOutlineCollection outlines, PdfBookmarkCollection bookmarks, Dictionary<PdfPage, SharpPage> pageMap)
        {
            foreach (PdfBookmark bookmark in bookmarks)
            {
                SharpPage target = null;
                if (bookmark.Destination?.Page != null)
                {
                    pageMap.TryGetValue(bookmark.Destination.Page, out target);
                }
                var outline = target != null ? outlines.Add(bookmark.Text, target) : outlines.Add(bookmark.Text, pageMap.Values.FirstOrDefault());
                AddOutlines(outline.Outlines, bookmark.ChildNodes, pageMap);
            }
        }

        private static PdfBookmark CopyBookmark(PdfBookmark bookmark, Dictionary<PdfPage, PdfPage> pageMap)
        {
            var copy = new PdfBookmark(bookmark.Text);
            if (bookmark.Destination != null)
            {
                PdfPage page = null;
                if (bookmark.Destination.Page != null)
                {
                    pageMap.TryGetValue(bookmark.Destination.Page, out page);
                }
                copy.Destination = new PdfDestination(page, bookmark.Destination.FitMode);
            }
            foreach (PdfBookmark child in bookmark.ChildNodes)
            {
                copy.ChildNodes.Add(CopyBookmark(child, pageMap));
            }
            return copy;
        }
    }
}
