using System.Drawing;
using System.Windows.Forms;

namespace BeldeVel.Core.WinForms.InteractiveShapes
{
    /// <summary>
    /// A shape drawn on a control that the mouse can select, click, move or resize. The control
    /// hit-tests with IsCollision and keeps the drag state on the shape itself.
    /// </summary>
    public interface IInteractiveShape
    {
        bool Dragging { get; set; }

        /// <summary>
        /// Where in the shape the mouse took hold, relative to Location.
        /// </summary>
        Point MouseOffset { get; set; }

        bool IsSelected { get; set; }

        eDraggingMode DraggingMode { get; set; }

        Point Location { get; set; }

        Rectangle BoundingRect { get; }

        bool AllowMove { get; }

        bool AllowResize { get; }

        bool Visible { get; set; }

        void Draw(Graphics g);

        bool IsCollision(Point aPoint);

        void HandleMouseClick(MouseEventArgs e);

        void HandleDoubleClick(MouseEventArgs e);

        void SetNewResizedWidth(double aWidth);
    }
}
