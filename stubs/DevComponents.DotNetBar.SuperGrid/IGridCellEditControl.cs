// Stand-in for DevComponents.DotNetBar.SuperGrid.IGridCellEditControl (DevComponents SuperGrid): what a cell editor
// offers the grid: its value, how it edits, renders and takes keys and mouse input.
using System;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar.SuperGrid.Style;

namespace DevComponents.DotNetBar.SuperGrid
{
    public interface IGridCellEditControl
    {
        bool CanInterrupt { get; }
        CellEditMode CellEditMode { get; }
        GridCell EditorCell { get; set; }
        Bitmap EditorCellBitmap { get; set; }
        string EditorFormattedValue { get; }
        EditorPanel EditorPanel { get; set; }
        object EditorValue { get; set; }
        bool EditorValueChanged { get; set; }
        Type EditorValueType { get; }
        StretchBehavior StretchBehavior { get; }
        bool SuspendUpdate { get; set; }
        ValueChangeBehavior ValueChangeBehavior { get; }

        void InitializeContext(GridCell cell, CellVisualStyle style);
        Size GetProposedSize(Graphics g, GridCell cell, CellVisualStyle style, Size constraintSize);
        bool BeginEdit(bool selectAll);
        bool EndEdit();
        bool CancelEdit();
        void CellRender(Graphics g);
        void CellKeyDown(KeyEventArgs e);
        bool WantsInputKey(Keys key, bool gridWantsKey);
        void OnCellMouseMove(MouseEventArgs e);
        void OnCellMouseEnter(EventArgs e);
        void OnCellMouseLeave(EventArgs e);
        void OnCellMouseUp(MouseEventArgs e);
        void OnCellMouseDown(MouseEventArgs e);
    }
}
