// Stand-in for DevComponents.DotNetBar.Rendering.SuperTabColorStates (DevComponents DotNetBar): a tab's colours per state.
namespace DevComponents.DotNetBar.Rendering
{
    public class SuperTabColorStates
    {
        public SuperTabItemStateColorTable Normal { get; } = new SuperTabItemStateColorTable();
        public SuperTabItemStateColorTable Selected { get; } = new SuperTabItemStateColorTable();
        public SuperTabItemStateColorTable MouseOver { get; } = new SuperTabItemStateColorTable();
        public SuperTabItemStateColorTable SelectedMouseOver { get; } = new SuperTabItemStateColorTable();
    }
}
