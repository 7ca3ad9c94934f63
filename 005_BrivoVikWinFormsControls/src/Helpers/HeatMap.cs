using OxyPlot;
namespace BrivoVik.WinFormsControls.Helpers
{
    public static class HeatMap
    {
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
