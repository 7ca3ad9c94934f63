// Stand-in for DevComponents.DotNetBar.SuperGrid.ValueChangeBehavior (DevComponents SuperGrid): what a changed editor value makes the grid redo.
namespace DevComponents.DotNetBar.SuperGrid
{
    public enum ValueChangeBehavior
    {
        None,
        InvalidateLayout,
        InvalidateRender,
    }
}
