// Stand-in for DevComponents.DotNetBar.SuperGrid.CellEditMode (DevComponents SuperGrid): how a cell editor is shown.
namespace DevComponents.DotNetBar.SuperGrid
{
    public enum CellEditMode
    {
        Modal,
        NonModal,
        InPlace,
    }
}
