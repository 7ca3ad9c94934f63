/*
 * A horizontal scroll bar that can paint itself through a ScrollBarReplacement built in the
 * constructor. While EnableStyling is on, painting, mouse input and invalidation go to that
 * replacement first, and the base handler runs after it either way. Changing EnableStyling
 * recreates the window handle so CreateParams can switch between the native bar and a plain
 * self-painted window. The replacement moves the bar through IScrollBarExtender.SetValue, which
 * sets Value and raises Scroll. Which border it draws depends on whether the parent is a
 * DataGridView.
 */
using System.Drawing;
using System.Windows.Forms;
namespace BrivoVik.WinFormsControls.ScrollBars;

/// <summary>
/// The horizontal twin of DGVScrollBar, for the grid's horizontal bar: an HScrollBar whose painting
/// and mouse handling go to ScrollBarReplacement while styling is enabled.
/// </summary>
internal class DGHScrollBar : HScrollBar, ScrollBarReplacement.IScrollBarExtender
{
private ScrollBarReplacement m_ScrollBarImpl;

private bool m_EnableStyling = true;

public bool IsBlackBackground
{
    get
    {
        return m_ScrollBarImpl.IsBlackBackground;
    }
    set 
    {
        m_ScrollBarImpl.IsBlackBackground = value;
    }
}
public DGHScrollBar()
{
    // The constructor creates the replacement first, because the pass-through properties, Dispose
    // and every override use it without a null check.
    m_ScrollBarImpl = new ScrollBarReplacement(this);

    // With UserPaint, Opaque and AllPaintingInWmPaint, all drawing happens in OnPaint with no
    // separate background erase, and ResizeRedraw repaints the whole bar after each resize.
    SetStyle(ControlStyles.UserPaint, true);
    SetStyle(ControlStyles.AllPaintingInWmPaint, true);
    SetStyle(ControlStyles.Opaque, true);
    SetStyle(ControlStyles.ResizeRedraw, true);
    SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
    SetStyle(ControlStyles.SupportsTransparentBackColor, false);
}

protected override CreateParams CreateParams
{
    get
    {
        var cp = base.CreateParams;
        if(m_EnableStyling)
        {
            // Clearing the class name gives a plain window instead of the native scroll bar class,
            // so only the overrides below draw the bar and take its input.
            cp.ClassName = null;
            cp.Style = 0x2000000;
            cp.Style |= 0x44000000;

            // Style is replaced outright above, so the visible and disabled bits must be added
            // back here from the control's own Visible and Enabled.
            if(Visible)
            {
                cp.Style |= 0x10000000;
            }
            if(!Enabled)
            {
                cp.Style |= 0x8000000;
            }

            if(RightToLeft == RightToLeft.Yes)
            {
                cp.ExStyle |= 0x2000;    //WS_EX_RTLREADING
                cp.ExStyle |= 0x1000;    //WS_EX_RIGHT
                cp.ExStyle |= 0x4000;    //WS_EX_LEFTSCROLLBAR
            }
        }
        return cp;
    }
}

protected override void Dispose(bool disposing)
{
    m_ScrollBarImpl.Dispose();
    base.Dispose(disposing);
}

[
System.ComponentModel.Browsable(true), System.ComponentModel.DefaultValue(true),
System.ComponentModel.Category("Appearance"),
System.ComponentModel.Description("Indicates whether custom styling (Office 2007 style) is enabled.")
]
public bool EnableStyling
{
    get
    {
        return m_EnableStyling;
    }
    set
    {
        if(m_EnableStyling != value)
        {
            m_EnableStyling = value;
            // An existing handle only picks up the new CreateParams when it is recreated; before a
            // handle exists, the value is simply used when the handle is first made.
            if(IsHandleCreated)
            {
                RecreateHandle();
            }
        }
    }
}

protected override void OnHandleCreated(EventArgs e)
{
    m_ScrollBarImpl.OnHandleCreated();
    base.OnHandleCreated(e);
}

protected override void OnMouseDown(MouseEventArgs e)
{
    if(m_EnableStyling)
    {
        m_ScrollBarImpl.OnMouseDown(e);
    }
    base.OnMouseDown(e);
}
protected override void OnMouseUp(MouseEventArgs e)
{
    if(m_EnableStyling)
    {
        m_ScrollBarImpl.OnMouseUp(e);
    }
    base.OnMouseUp(e);
}
protected override void OnMouseEnter(EventArgs e)
{
    if(m_EnableStyling)
    {
        m_ScrollBarImpl.OnMouseEnter(e);
    }
    base.OnMouseEnter(e);
}
protected override void OnMouseLeave(EventArgs e)
{
    if(m_EnableStyling)
    {
        m_ScrollBarImpl.OnMouseLeave(e);
    }
    base.OnMouseLeave(e);
}
protected override void OnMouseMove(MouseEventArgs e)
{
    if(m_EnableStyling)
    {
        // The replacement's scroll values are refreshed on every move, before it handles the move.
        m_ScrollBarImpl.UpdateScrollValues();
        m_ScrollBarImpl.OnMouseMove(e);
    }
    base.OnMouseMove(e);
}
protected override void OnPaint(PaintEventArgs e)
{
    if(m_EnableStyling)
    {
        m_ScrollBarImpl.OnPaint(e);
    }
    base.OnPaint(e);
}


protected override void NotifyInvalidate(Rectangle invalidatedArea)
{
    if(m_EnableStyling)
    {
        m_ScrollBarImpl.NotifyInvalidate(invalidatedArea);
    }
    base.NotifyInvalidate(invalidatedArea);
}

protected override void OnResize(EventArgs e)
{
    // This refresh runs whether or not styling is enabled.
    UpdateScrollValues();
    base.OnResize(e);
}

public void UpdateScrollValues()
{
    m_ScrollBarImpl.UpdateScrollValues();
}

protected override void OnParentChanged(EventArgs e)
{
    // When the parent is a grid, the bar draws side borders only; under any other parent, or with
    // no parent, it draws a full border.
    if(Parent is DataGridView)
    {
        m_ScrollBarImpl.ScrollBarCore.SideBorderOnly = true;
        m_ScrollBarImpl.ScrollBarCore.HasBorder = false;
    }
    else
    {
        m_ScrollBarImpl.ScrollBarCore.SideBorderOnly = false;
        m_ScrollBarImpl.ScrollBarCore.HasBorder = true;
    }
    base.OnParentChanged(e);
}
public bool AppStyleScrollBar
{
    get
    {
        return m_ScrollBarImpl.AppStyleScrollBar;
    }
    set
    {
        m_ScrollBarImpl.AppStyleScrollBar = value;
    }
}

/// <summary>
/// The replacement moves the bar through this method. The old value is read before the assignment
/// so the Scroll event carries both values: moving from 10 to 25 raises args with OldValue 10 and
/// NewValue 25.
/// </summary>
void ScrollBarReplacement.IScrollBarExtender.SetValue(int newValue, ScrollEventType type)
{
    int oldValue = Value;
    Value = newValue;

    ScrollEventArgs e = new ScrollEventArgs(type, oldValue, newValue, ScrollOrientation.HorizontalScroll);
    OnScroll(e);
}
}
