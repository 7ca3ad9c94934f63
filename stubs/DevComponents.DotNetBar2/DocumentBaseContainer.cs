// Stand-in for DevComponents.DotNetBar.DocumentBaseContainer (DevComponents DotNetBar): base of the document layout entries.
namespace DevComponents.DotNetBar
{
    public abstract class DocumentBaseContainer
    {
        public int LayoutWidth { get; set; }
        public int LayoutHeight { get; set; }
    }
}
