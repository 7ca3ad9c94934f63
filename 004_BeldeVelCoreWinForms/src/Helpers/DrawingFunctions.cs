/*
 * Measures strings to place them by their centre or by the midpoint of an edge, draws centred
 * text, hands out cached Arial fonts, and builds octagon points and simple hit tests. Fonts come
 * from one static cache keyed first by style and then by size rounded to a quarter point. The same
 * Font instance is therefore returned to every caller that asks for a matching size and style.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace BeldeVel.Core.WinForms.Helpers
{
    public static class DrawingFunctions
    {
        /// <summary>
        /// Centring both axes makes DrawString treat the given point as the text's centre rather
        /// than its top-left.
        /// </summary>
        private static StringFormat _centerStringFormat = new StringFormat() { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center };

        /// <summary>
        /// Cached fonts are never removed or disposed. The dictionaries have no locking, so calls
        /// should come from one thread.
        /// </summary>
        private static Dictionary<FontStyle, Dictionary<float, Font>> DICTIONARY_OF_FONTS = new Dictionary<FontStyle, Dictionary<float, Font>>();

        /// <summary>
        /// Halving the measured size moves the anchor from the centre to the top-left: 100x20 text
        /// centred at (50, 50) starts at (0, 40).
        /// </summary>
        public static PointF GetPointForTopLeftOfStringFromCenter(PointF aCenterPoint, Graphics aGraphics, string aString, Font aFont)
        {
            SizeF textSize = aGraphics.MeasureString(aString, aFont);
            return new PointF(aCenterPoint.X - (textSize.Width / 2), aCenterPoint.Y - (textSize.Height / 2));
        }

        public static RectangleF GetRectangleForStringFromCenter(PointF aCenterPoint, Graphics aGraphics, string aString, Font aFont)
        {
            SizeF textSize = aGraphics.MeasureString(aString, aFont);
            return new RectangleF(new PointF(aCenterPoint.X - (textSize.Width / 2), aCenterPoint.Y - (textSize.Height / 2)), textSize);
        }

        /// <summary>
        /// This and the left, right and bottom variants offset by half the size on the centred
        /// axis, and by either the full width or height or nothing on the anchored edge.
        /// </summary>
        public static RectangleF GetRectangleForStringFromTopCenter(PointF aTopCenterPoint, Graphics aGraphics, string aString, Font aFont)
        {
            SizeF textSize = aGraphics.MeasureString(aString, aFont);
            return new RectangleF(new PointF(aTopCenterPoint.X - (textSize.Width / 2), aTopCenterPoint.Y), textSize);
        }

        public static RectangleF GetRectangleForStringFromBottomCenter(PointF aBottomCenterPoint, Graphics aGraphics, string aString, Font aFont)
        {
            SizeF textSize = aGraphics.MeasureString(aString, aFont);
            return new RectangleF(new PointF(aBottomCenterPoint.X - (textSize.Width / 2), aBottomCenterPoint.Y - textSize.Height), textSize);
        }

        public static RectangleF GetRectangleForStringFromLeftCenter(PointF aLeftCenterPoint, Graphics aGraphics, string aString, Font aFont)
        {
            SizeF textSize = aGraphics.MeasureString(aString, aFont);
            return new RectangleF(new PointF(aLeftCenterPoint.X, aLeftCenterPoint.Y - (textSize.Height / 2)), textSize);
        }

        public static RectangleF GetRectangleForStringFromRightCenter(PointF aRightCenterPoint, Graphics aGraphics, string aString, Font aFont)
        {
            SizeF textSize = aGraphics.MeasureString(aString, aFont);
            return new RectangleF(new PointF(aRightCenterPoint.X - textSize.Width, aRightCenterPoint.Y - (textSize.Height / 2)), textSize);
        }

        public static void DrawCenteredString(Graphics aGraphics, int fontSize, string aString, Brush fontBrush, PointF centerPoint)
        {
            // Uses the shared bold font, so the int size maps to a whole-point cached font.
            Font f = GetSharedFont(fontSize, FontStyle.Bold);
            aGraphics.DrawString(aString, f, fontBrush, centerPoint, DrawingFunctions._centerStringFormat);
        }

        public static void DrawCenteredString(Graphics aGraphics, Font f, string aString, Brush fontBrush, PointF centerPoint)
        {
            aGraphics.DrawString(aString, f, fontBrush, centerPoint, DrawingFunctions._centerStringFormat);
        }

        public static Font GetSharedFont(float aFontSize, FontStyle aFontStyle)
        {
            // Rounds to the nearest quarter point: 10.3 gives 10 + round(1.2)/4 = 10.25, and 10.4
            // gives 10.5. Math.Round sends halves to even, so 10.125 becomes 10.0. Sizes under 0.1
            // are raised to 0.1.
            double nearestfourth = Math.Floor(aFontSize);
            nearestfourth += (Math.Round((aFontSize - nearestfourth) * 4d) / 4d);
            if (nearestfourth < 0.1)
            {
                nearestfourth = 0.1;
            }
            Dictionary<float, Font> dic = null;

            if (!DICTIONARY_OF_FONTS.TryGetValue(aFontStyle, out dic))
            {
                dic = new Dictionary<float, Font>();
                DICTIONARY_OF_FONTS.Add(aFontStyle, dic);
            }

            Font f = null;
            if (!dic.TryGetValue(Convert.ToSingle(nearestfourth), out f))
            {
                // Returned fonts are shared by all callers, so disposing one breaks later users of
                // that size and style.
                f = new Font("Arial", Convert.ToSingle(nearestfourth), aFontStyle);
                dic.Add(Convert.ToSingle(nearestfourth), f);
            }
            return f;
        }

        public static PointF[] GetPointsForOctagon(PointF aTopLeft, SizeF aSize)
        {
            PointF[] points = new PointF[8];

            // For a regular octagon of width W, each side is W/(1+√2) and each corner cut is
            // side/√2. With W = 100 the side is about 41.42 and the cut about 29.29, so point 0 is
            // (29.29, 0) and point 2 is (100, 29.29). Points run clockwise from the top edge. Only
            // aSize.Width is used, also for the vertical extent.
            float sideLength = aSize.Width / 2.4142137f;
            float cornerLength = sideLength / 1.4142165f;

            points[0].X = aTopLeft.X + cornerLength;
            points[0].Y = aTopLeft.Y;

            points[1].X = aTopLeft.X + sideLength + cornerLength;
            points[1].Y = aTopLeft.Y;

            points[2].X = aTopLeft.X + aSize.Width;
            points[2].Y = aTopLeft.Y + cornerLength;

            points[3].X = aTopLeft.X + aSize.Width;
            points[3].Y = aTopLeft.Y + sideLength + cornerLength;

            points[4].X = aTopLeft.X + sideLength + cornerLength;
            points[4].Y = aTopLeft.Y + aSize.Width;

            points[5].X = aTopLeft.X + cornerLength;
            points[5].Y = aTopLeft.Y + aSize.Width;

            points[6].X = aTopLeft.X;
            points[6].Y = aTopLeft.Y + sideLength + cornerLength;

            points[7].X = aTopLeft.X;
            points[7].Y = aTopLeft.Y + cornerLength;

            return points;
        }

        /// <summary>
        /// Integer division rounds down: Rectangle(0, 0, 5, 5) gives (2, 2).
        /// </summary>
        public static Point GetCenter(this Rectangle r)
        {
            return new Point(r.X + r.Width / 2, r.Y + r.Height / 2);
        }

        public static bool IsCollision(Point aPoint, Rectangle aRect)
        {
            // The point becomes a 2x2 box reaching right and down. With aRect at (10, 10, 5, 5),
            // the point (9, 9) counts as a hit but (15, 15) does not.
            Rectangle pointRect = new Rectangle(aPoint, new Size(2, 2));
            if (aRect.IntersectsWith(pointRect))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns true on the first overlap; an empty list gives false.
        /// </summary>
        public static bool DoesRectIntersect(List<RectangleF> aListOfRectsToCompare, RectangleF aRect)
        {
            foreach (RectangleF r in aListOfRectsToCompare)
            {
                if (r.IntersectsWith(aRect))
                {
                    return true;
                }
            }
            return false;
        }
    }
}
