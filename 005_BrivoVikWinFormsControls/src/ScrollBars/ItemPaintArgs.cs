namespace BrivoVik.WinFormsControls.ScrollBars;

/// <summary>
/// Arguments passed to an <see cref="ItemPaint"/> event handler.
/// </summary>
public class ItemPaintArgs
{
public Graphics Graphics;

public Control ContainerControl;

public bool IsBlackBackground;

/// <summary>
/// The parameters take the control first, then the graphics, which differs from the field order.
/// </summary>
public ItemPaintArgs(Control control, Graphics g, bool anIsBlackBackground)
{
    Graphics = g;
    ContainerControl = control;
    IsBlackBackground = anIsBlackBackground;

}
}
