// Stand-in for DevComponents.DotNetBar.DocumentDockContainer (DevComponents DotNetBar): the document layout of a dock site,
// the bars it holds side by side or one under the other.
using System.Collections.Generic;

namespace DevComponents.DotNetBar
{
    public class DocumentDockContainer : DocumentBaseContainer
    {
        public DocumentDockContainer() { }

        public DocumentDockContainer(DocumentBaseContainer[] documents, eOrientation orientation)
        {
            Documents.AddRange(documents);
            Orientation = orientation;
        }

        public List<DocumentBaseContainer> Documents { get; } = new List<DocumentBaseContainer>();
        public eOrientation Orientation { get; set; }
    }
}
