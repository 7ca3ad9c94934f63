// Stand-in for DevComponents.DotNetBar.Rendering.SuperTabItemColorTable (DevComponents DotNetBar): the colours of one
// SuperTabItem; the tab strip draws the tab's border in the outer border colour of its state.
namespace DevComponents.DotNetBar.Rendering
{
    public class SuperTabItemColorTable
    {
        public SuperTabColorStates Default { get; } = new SuperTabColorStates();
    }
}
