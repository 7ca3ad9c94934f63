using OxyPlot;
namespace BrivoVik.WinFormsControls.Helpers
{
    public static class HeatMap
    {
        /// <summary>
        /// The colour of a value against its reference: the reference itself is white, values
        /// below it turn green and values above it red, full at the range's min and max. Lower is
        /// better (times); invert swaps the two. Empty while no range is known.
        /// </summary>
        public static System.Drawing.Color Calculate(double aValue, double aReferenceValue, double aMinValue, double aMaxValue, bool invert)
        {
            if (aMinValue == double.MaxValue || aMaxValue == double.MaxValue || double.IsNaN(aValue))
            {
                return System.Drawing.Color.Empty;
            }
            double share;
            if (aValue < aReferenceValue)
            {
                share = aReferenceValue == aMinValue ? 1 : (aReferenceValue - aValue) / (aReferenceValue - aMinValue);
            }
            else
            {
                share = aMaxValue == aReferenceValue ? 0 : -(aValue - aReferenceValue) / (aMaxValue - aReferenceValue);
            }
            if (invert)
            {
                share = -share;
            }
            int fade = LimitColourRange((int)(255 - 255 * Math.Min(1, Math.Abs(share))));
            return share >= 0
                ? System.Drawing.Color.FromArgb(fade, 255, fade)
                : System.Drawing.Color.FromArgb(255, fade, fade);
        }

        /// <summary>
        /// Clamps to a colour channel's 0–255 range: -5 becomes 0 and 300 becomes 255.
        /// </summary>
        private static int LimitColourRange(int colourValue)
        {
            if (colourValue < 0)
            {
                return 0;
            }
            else if (colourValue > 255)
            {
                return 255;
            }
            else
            {
                return colourValue;
            }
        }
    }
}
