/*
 * Does the drawing and mouse handling for a scroll bar that calls into it from its own events.
 * Minimum, Maximum, Value, LargeChange and SmallChange are copied from the bar by
 * UpdateScrollValues before painting and before a press is handled. GetPartBounds works out the
 * arrows, track and thumb from those copies, and HitTest uses the same geometry. A press either
 * scrolls at once or starts a thumb drag, which mouse moves carry on. Scroll clamps the value and
 * casts the bar to IScrollBarExtender, so the bar passed in must implement it.
 */
using System.Drawing;
using System.Windows.Forms;
namespace BrivoVik.WinFormsControls.ScrollBars;

/// <summary>
/// Paints a native ScrollBar (DGVScrollBar, DGHScrollBar) with ScrollBarPainter and turns the mouse
/// on its arrows, track and thumb into scroll values, which it hands back through IScrollBarExtender.
/// </summary>
internal class ScrollBarReplacement : IDisposable
{
    /// <summary>
    /// Implemented by the scroll bar that owns the replacement: sets its value and raises its Scroll.
    /// </summary>
    public interface IScrollBarExtender
    {
        /// <summary>
        /// Scroll calls this only with a value it has already clamped to the reachable range.
        /// </summary>
        void SetValue(int newValue, ScrollEventType type);
    }

    /// <summary>
    /// Border settings of the painted bar; inside a DataGridView only the side border is drawn.
    /// </summary>
    public class ScrollBarCoreSettings
    {
        public bool SideBorderOnly { get; set; }
        public bool HasBorder { get; set; } = true;
    }

    private enum ePart { None, Decrease, Increase, TrackBefore, TrackAfter, Thumb }

    private readonly ScrollBar myBar;
    private readonly ScrollBarPainter myPainter = new ScrollBarPainter();
    private ePart myMouseOverPart = ePart.None;
    private ePart myPressedPart = ePart.None;
    private bool myMouseOverControl;
    /// <summary>
    /// This is the distance from the thumb's leading edge to the point of the press, which keeps
    /// the thumb at the same spot under the cursor while it is dragged.
    /// </summary>
    private int myDragOffset;
    private int myMinimum, myMaximum, myValue, myLargeChange, mySmallChange;

    public ScrollBarReplacement(ScrollBar aScrollBar)
    {
        myBar = aScrollBar;
        UpdateScrollValues();
    }

    public bool IsBlackBackground { get; set; }

    public bool AppStyleScrollBar { get; set; }

    public ScrollBarCoreSettings ScrollBarCore { get; } = new ScrollBarCoreSettings();

    private bool IsHorizontal => myBar is HScrollBar;

    private int Length => IsHorizontal ? myBar.Width : myBar.Height;

    private int Breadth => IsHorizontal ? myBar.Height : myBar.Width;

    public void UpdateScrollValues()
    {
        myMinimum = myBar.Minimum;
        myMaximum = myBar.Maximum;
        myValue = myBar.Value;
        myLargeChange = myBar.LargeChange;
        mySmallChange = myBar.SmallChange;
    }

    public void OnHandleCreated()
    {
        UpdateScrollValues();
    }

    public void NotifyInvalidate(Rectangle invalidatedArea)
    {
        UpdateScrollValues();
    }

    // The arrows are square; the thumb's length stands to the track as LargeChange to the range.
    private Rectangle GetPartBounds(ePart part)
    {
        // Example: Length 200, Breadth 17, Minimum 0, Maximum 99, LargeChange 10 and Value 45 give
        // arrow 17, track 166, range 100, thumbLength 16, scrollable 90 and thumbStart 17 + 150 *
        // 45 / 90 = 92. Capping arrow at half the length lets both arrows fit on a short bar.
        int arrow = Math.Min(Breadth, Length / 2);
        int track = Math.Max(0, Length - 2 * arrow);
        int range = Math.Max(1, myMaximum - myMinimum + 1);
        // The thumb is at least 8 pixels long unless the track itself is shorter than that.
        int thumbLength = Math.Min(track, Math.Max(8, track * Math.Max(1, myLargeChange) / range));
        int scrollable = Math.Max(1, range - myLargeChange);
        // The offset is clamped to 0..scrollable, so an out-of-range value still puts the thumb
        // inside the track.
        int thumbStart = arrow + (track - thumbLength) * Math.Max(0, Math.Min(scrollable, myValue - myMinimum)) / scrollable;
        int start, length;
        switch (part)
        {
            case ePart.Decrease: start = 0; length = arrow; break;
            case ePart.Increase: start = Length - arrow; length = arrow; break;
            // The track pieces shrink to zero length when the thumb touches an arrow.
            case ePart.TrackBefore: start = arrow; length = thumbStart - arrow; break;
            case ePart.TrackAfter: start = thumbStart + thumbLength; length = Length - arrow - start; break;
            case ePart.Thumb: start = thumbStart; length = thumbLength; break;
            default: return Rectangle.Empty;
        }
        return IsHorizontal ? new Rectangle(start, 0, length, Breadth) : new Rectangle(0, start, Breadth, length);
    }

    private ePart HitTest(Point p)
    {
        // The first part whose rectangle holds the point is returned.
        foreach (ePart part in new[] { ePart.Decrease, ePart.Increase, ePart.Thumb, ePart.TrackBefore, ePart.TrackAfter })
        {
            if (GetPartBounds(part).Contains(p)) return part;
        }
        return ePart.None;
    }

    private eScrollBarState GetState(ePart part)
    {
        // When more than one state applies, disabled comes first, then pressed, then hover over
        // the part, then hover over the control.
        if (!myBar.Enabled) return eScrollBarState.Disabled;
        if (myPressedPart == part) return eScrollBarState.Pressed;
        if (myMouseOverPart == part) return eScrollBarState.PartMouseOver;
        return myMouseOverControl ? eScrollBarState.ControlMouseOver : eScrollBarState.Normal;
    }

    public void OnPaint(PaintEventArgs e)
    {
        // The values are refreshed first so that the drawn geometry matches the bar as it is now.
        UpdateScrollValues();
        var g = e.Graphics;
        myPainter.PaintBackground(g, myBar.ClientRectangle, GetState(ePart.None), IsHorizontal, ScrollBarCore.SideBorderOnly, myBar.RightToLeft == RightToLeft.Yes, IsBlackBackground);
        myPainter.PaintThumb(g, GetPartBounds(ePart.Decrease), IsHorizontal ? eScrollThumbPosition.Left : eScrollThumbPosition.Top, GetState(ePart.Decrease), IsBlackBackground);
        myPainter.PaintThumb(g, GetPartBounds(ePart.Increase), IsHorizontal ? eScrollThumbPosition.Right : eScrollThumbPosition.Bottom, GetState(ePart.Increase), IsBlackBackground);
        if (IsHorizontal)
            myPainter.PaintTrackHorizontal(g, GetPartBounds(ePart.Thumb), GetState(ePart.Thumb), IsBlackBackground);
        else
            myPainter.PaintTrackVertical(g, GetPartBounds(ePart.Thumb), GetState(ePart.Thumb), IsBlackBackground);
    }

    private void Scroll(int newValue, ScrollEventType type)
    {
        // This is the highest reachable value. With Maximum 99 and LargeChange 10 it is 90. The
        // outer Math.Max keeps the range from inverting when LargeChange exceeds the range.
        int highest = myMaximum - myLargeChange + 1;
        newValue = Math.Max(myMinimum, Math.Min(Math.Max(myMinimum, highest), newValue));
        ((IScrollBarExtender)myBar).SetValue(newValue, type);
        // The copies are re-read after SetValue so that later hit tests and drags start from the
        // value the bar actually took.
        UpdateScrollValues();
        myBar.Invalidate();
    }

    public void OnMouseDown(MouseEventArgs e)
    {
        if (e.Button != MouseButtons.Left) return;
        UpdateScrollValues();
        // The pressed part is kept until mouse up. It drives the pressed look and tells
        // OnMouseMove that a thumb drag is under way.
        myPressedPart = HitTest(e.Location);
        switch (myPressedPart)
        {
            case ePart.Decrease: Scroll(myValue - mySmallChange, ScrollEventType.SmallDecrement); break;
            case ePart.Increase: Scroll(myValue + mySmallChange, ScrollEventType.SmallIncrement); break;
            case ePart.TrackBefore: Scroll(myValue - myLargeChange, ScrollEventType.LargeDecrement); break;
            case ePart.TrackAfter: Scroll(myValue + myLargeChange, ScrollEventType.LargeIncrement); break;
            case ePart.Thumb:
                var thumb = GetPartBounds(ePart.Thumb);
                myDragOffset = IsHorizontal ? e.X - thumb.X : e.Y - thumb.Y;
                break;
        }
        myBar.Invalidate();
    }

    public void OnMouseUp(MouseEventArgs e)
    {
        if (myPressedPart == ePart.Thumb)
        {
            // Releasing the thumb reports the value reached by dragging once more, as the final
            // position.
            Scroll(myValue, ScrollEventType.ThumbPosition);
        }
        myPressedPart = ePart.None;
        myBar.Invalidate();
    }

    public void OnMouseMove(MouseEventArgs e)
    {
        if (myPressedPart == ePart.Thumb)
        {
            // This is the arrow's length along the bar: its width when the bar is horizontal and
            // its height when it is vertical.
            int arrow = GetPartBounds(ePart.Decrease).Width * (IsHorizontal ? 1 : 0) + GetPartBounds(ePart.Decrease).Height * (IsHorizontal ? 0 : 1);
            int thumbLength = IsHorizontal ? GetPartBounds(ePart.Thumb).Width : GetPartBounds(ePart.Thumb).Height;
            // These are the pixels the thumb can travel. The floor of 1 prevents division by zero.
            int free = Math.Max(1, Length - 2 * arrow - thumbLength);
            int position = (IsHorizontal ? e.X : e.Y) - myDragOffset - arrow;
            int scrollable = Math.Max(1, myMaximum - myMinimum + 1 - myLargeChange);
            // With the example geometry, free is 200 - 34 - 16 = 150. A cursor at x 92 with offset
            // 0 gives position 75, and the value becomes 0 + 75 * 90 / 150 = 45.
            Scroll(myMinimum + position * scrollable / free, ScrollEventType.ThumbTrack);
            // Hover tracking is skipped while dragging.
            return;
        }
        var part = HitTest(e.Location);
        // The bar is repainted only when the hovered part changes, not on every move.
        if (part != myMouseOverPart)
        {
            myMouseOverPart = part;
            myBar.Invalidate();
        }
    }

    public void OnMouseEnter(EventArgs e)
    {
        myMouseOverControl = true;
        myBar.Invalidate();
    }

    public void OnMouseLeave(EventArgs e)
    {
        myMouseOverControl = false;
        // The hovered part is cleared so that no part stays highlighted after the cursor leaves.
        myMouseOverPart = ePart.None;
        myBar.Invalidate();
    }

    public void Dispose()
    {
    }
}
