/*
 * Draws the parts of a custom scroll bar with GDI+: the arrow buttons, the track and the
 * background. Each part picks its colour or bitmap from an eScrollBarState value and from whether
 * the bar sits on a black or a white background. PaintThumb clears its rectangle and then centres
 * an arrow bitmap from the resources, using GetDrawingLocationForCenteredBitmap to place it. The
 * two track methods choose a grey fill by state and inset their rectangle by one pixel. The class
 * holds no fields, so its methods can be called in any order, and the virtual ones can be
 * overridden part by part.
 */
using System.Drawing;
using BrivoVik.WinFormsControls.Properties;

namespace BrivoVik.WinFormsControls.ScrollBars;

internal class ScrollBarPainter
{
    /// <summary>
    /// Picks the arrow direction from position, then the bitmap from state. Normal and
    /// ControlMouseOver share the plain arrow, PartMouseOver and Pressed share the hovered arrow,
    /// and Disabled draws only the fill. A position value outside the four cases also leaves just
    /// the fill.
    /// </summary>
    public virtual void PaintThumb(Graphics g, Rectangle bounds, eScrollThumbPosition position, eScrollBarState state, bool isBlackBackground)
    {
        // The solid fill goes down first so the arrow bitmap is drawn over a cleared area, and any
        // transparent pixels in the bitmap show this colour.
        using (SolidBrush sb = new SolidBrush(isBlackBackground ? Color.Black : Color.White))
        {
            g.FillRectangle(sb, bounds);
        }

        switch (position)
        {
            case eScrollThumbPosition.Top:
                switch (state)
                {
                    case eScrollBarState.Normal:
                    case eScrollBarState.ControlMouseOver:
                        if (isBlackBackground) g.DrawImage(Resources.ScrollArrowUp_BlackBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowUp_BlackBG, bounds));
                        else g.DrawImage(Resources.ScrollArrowUp_WhiteBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowUp_WhiteBG, bounds));
                        break;

                    // No bitmap is drawn here, so a disabled button shows as an empty square of
                    // background colour.
                    case eScrollBarState.Disabled:
                        break;

                    case eScrollBarState.PartMouseOver:
                    case eScrollBarState.Pressed:
                        if (isBlackBackground) g.DrawImage(Resources.ScrollArrowUp_Hovered_BlackBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowUp_Hovered_BlackBG, bounds));
                        else g.DrawImage(Resources.ScrollArrowUp_Hovered_WhiteBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowUp_Hovered_WhiteBG, bounds));
                        break;
                }
                break;

            case eScrollThumbPosition.Bottom:
                switch (state)
                {
                    case eScrollBarState.Normal:
                    case eScrollBarState.ControlMouseOver:
                        if (isBlackBackground) g.DrawImage(Resources.ScrollArrowDown_BlackBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowDown_BlackBG, bounds));
                        else g.DrawImage(Resources.ScrollArrowDown_WhiteBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowDown_WhiteBG, bounds));
                        break;

                    case eScrollBarState.Disabled:
                        break;

                    case eScrollBarState.PartMouseOver:
                    case eScrollBarState.Pressed:
                        if (isBlackBackground) g.DrawImage(Resources.ScrollArrowDown_Hovered_BlackBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowDown_Hovered_BlackBG, bounds));
                        else g.DrawImage(Resources.ScrollArrowDown_Hovered_WhiteBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowDown_Hovered_WhiteBG, bounds));
                        break;
                }
                break;

            case eScrollThumbPosition.Left:
                switch (state)
                {
                    case eScrollBarState.Normal:
                    case eScrollBarState.ControlMouseOver:
                        if (isBlackBackground) g.DrawImage(Resources.ScrollArrowLeft_BlackBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowLeft_BlackBG, bounds));
                        else g.DrawImage(Resources.ScrollArrowLeft_WhiteBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowLeft_WhiteBG, bounds));
                        break;

                    case eScrollBarState.Disabled:
                        break;

                    case eScrollBarState.PartMouseOver:
                    case eScrollBarState.Pressed:
                        if (isBlackBackground) g.DrawImage(Resources.ScrollArrowLeft_Hovered_BlackBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowLeft_Hovered_BlackBG, bounds));
                        else g.DrawImage(Resources.ScrollArrowLeft_Hovered_WhiteBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowLeft_Hovered_WhiteBG, bounds));
                        break;
                }
                break;

            case eScrollThumbPosition.Right:
                switch (state)
                {
                    case eScrollBarState.Normal:
                    case eScrollBarState.ControlMouseOver:
                        if (isBlackBackground) g.DrawImage(Resources.ScrollArrowRight_BlackBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowRight_BlackBG, bounds));
                        else g.DrawImage(Resources.ScrollArrowRight_WhiteBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowRight_WhiteBG, bounds));
                        break;

                    case eScrollBarState.Disabled:
                        break;

                    case eScrollBarState.PartMouseOver:
                    case eScrollBarState.Pressed:
                        if (isBlackBackground) g.DrawImage(Resources.ScrollArrowRight_Hovered_BlackBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowRight_Hovered_BlackBG, bounds));
                        else g.DrawImage(Resources.ScrollArrowRight_Hovered_WhiteBG, GetDrawingLocationForCenteredBitmap(Resources.ScrollArrowRight_Hovered_WhiteBG, bounds));
                        break;
                }
                break;
        }
    }

    /// <summary>
    /// Subtracts half the bitmap size from the centre of the bounds, using integer division. For
    /// bounds at (10,20) sized 17x17 and a 7x7 bitmap, X = 10 + 8 - 3 = 15 and Y = 20 + 8 - 3 = 25,
    /// so the image covers 15..21 inside 10..26. A bitmap larger than the bounds gets a location
    /// above or left of the bounds' origin.
    /// </summary>
    public static Point GetDrawingLocationForCenteredBitmap(Bitmap aBitmap, Rectangle aBounds)
    {
        int drawLocationX = aBounds.Location.X + aBounds.Width / 2 - aBitmap.Width / 2;
        int drawLocationY = aBounds.Location.Y + aBounds.Height / 2 - aBitmap.Height / 2;
        return new Point(drawLocationX, drawLocationY);
    }

    /// <summary>
    /// Normal uses a darker grey on black or a mid grey on white. The three hover and press states
    /// use a lighter grey on black, or black on white. Disabled, and any unlisted state, keeps
    /// Color.Empty, whose alpha is zero, so the fill paints nothing visible.
    /// </summary>
    public virtual void PaintTrackVertical(Graphics g, Rectangle bounds, eScrollBarState state, bool isBlackBackground)
    {
        Color colorToUse = Color.Empty;
        switch (state)
        {
            case eScrollBarState.Normal:
                colorToUse = isBlackBackground ? Color.FromArgb(255, 100, 100, 100) : Color.FromArgb(255, 135, 135, 135);
                break;
            case eScrollBarState.PartMouseOver:
            case eScrollBarState.ControlMouseOver:
            case eScrollBarState.Pressed:
                colorToUse = isBlackBackground ? Color.FromArgb(255, 150, 150, 150) : Color.Black;
                break;

            case eScrollBarState.Disabled:
                break;
        }

        // Moves the left edge right by one pixel and narrows the width by one, so the leftmost
        // pixel column of the bounds stays unpainted. For example, bounds (0,0,10,100) become
        // (1,0,9,100).
        Rectangle drawBounds = new Rectangle(new Point(bounds.Location.X + 1, bounds.Location.Y), new Size(bounds.Width - 1, bounds.Height));
        using (SolidBrush sb = new SolidBrush(colorToUse))
        {
            g.FillRectangle(sb, drawBounds);
        }
    }

    /// <summary>
    /// Uses the same state-to-colour choice as PaintTrackVertical. Only the inset differs.
    /// </summary>
    public virtual void PaintTrackHorizontal(Graphics g, Rectangle bounds, eScrollBarState state, bool isBlackBackground)
    {
        Color colorToUse = Color.Empty;
        switch (state)
        {
            case eScrollBarState.Normal:
                colorToUse = isBlackBackground ? Color.FromArgb(255, 100, 100, 100) : Color.FromArgb(255, 135, 135, 135);
                break;
            case eScrollBarState.PartMouseOver:
            case eScrollBarState.ControlMouseOver:
            case eScrollBarState.Pressed:
                colorToUse = isBlackBackground ? Color.FromArgb(255, 150, 150, 150) : Color.Black;
                break;

            case eScrollBarState.Disabled:
                break;
        }

        // Moves the top edge down by one pixel and reduces the height by one, so the top row of
        // the bounds stays unpainted. For example, (0,0,100,10) becomes (0,1,100,9).
        Rectangle drawBounds = new Rectangle(new Point(bounds.Location.X, bounds.Location.Y + 1), new Size(bounds.Width, bounds.Height - 1));
        using (SolidBrush sb = new SolidBrush(colorToUse))
        {
            g.FillRectangle(sb, drawBounds);
        }
    }

    /// <summary>
    /// Fills the whole bounds with solid black or white, chosen by isBlackBackground. This is the
    /// same colour PaintThumb uses behind its arrows, so the buttons blend into the background.
    /// </summary>
    public virtual void PaintBackground(Graphics g, Rectangle bounds, eScrollBarState state, bool horizontal, bool sideBorderOnly, bool rtl, bool isBlackBackground)
    {
        using (SolidBrush sb = new SolidBrush(isBlackBackground ? Color.Black : Color.White))
        {
            g.FillRectangle(sb, bounds);
        }
    }
}
