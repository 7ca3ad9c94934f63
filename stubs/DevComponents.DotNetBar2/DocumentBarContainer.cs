// Stand-in for DevComponents.DotNetBar.DocumentBarContainer (DevComponents DotNetBar): a bar's place (and size) in the
// document layout of a dock site.
namespace DevComponents.DotNetBar
{
    public class DocumentBarContainer : DocumentBaseContainer
    {
        public DocumentBarContainer() { }

        public DocumentBarContainer(Bar bar, int width, int height)
        {
            Bar = bar;
            LayoutWidth = width;
            LayoutHeight = height;
        }

        public Bar Bar { get; set; }
    }
}
