/*
 * Converts System.Drawing colours to and from "#RRGGBB" text and packed ARGB integers, picks black
 * or white text for a background, generates random darker colours, and maps a value onto a
 * green-yellow-red scale. Every method is static and stateless. GetRandomHTMLColour chains
 * GetRandomColour into GetHTMLOfColour, and GetBrushForTextColor builds on GetTextColor.
 */
using BeldeVel.Core.NETStandard.Helpers;

using System;
using System.Drawing;

namespace BeldeVel.Core.WinForms.Helpers
{
    public static class ColorFunctionsWinForms
    {
        /// <summary>
        /// Alpha is dropped and the hex digits are uppercase, so RGB(16, 32, 255) gives "#1020FF"
        /// whatever its alpha.
        /// </summary>
        public static string GetHTMLOfColour(this Color c)
        {
            string red = "" + c.R.ToString("X2");
            string green = "" + c.G.ToString("X2");
            string blue = "" + c.B.ToString("X2");
            return "#" + red + green + blue;
        }

        public static Color GetColourFromHTMLString(string aString)
        {
            if (aString == null)
            {
                return Color.Transparent;
            }
            // Index 0 is skipped as the '#' and alpha is forced to 255, so the string needs at
            // least seven characters; "#1020FF" gives opaque RGB(16, 32, 255).
            int red = Convert.ToInt32(aString.Substring(1, 2), 16);
            int green = Convert.ToInt32(aString.Substring(3, 2), 16);
            int blue = Convert.ToInt32(aString.Substring(5, 2), 16);
            return Color.FromArgb(255, red, green, blue);
        }

        public static Color GetColourFromARGB(string aString)
        {
            if (string.IsNullOrWhiteSpace(aString))
            {
                return Color.Transparent;
            }
            // The text is a signed decimal of the packed ARGB value, so "-16777216" (0xFF000000)
            // gives opaque black.
            if (!int.TryParse(aString, out int argb))
            {
                return Color.Transparent;
            }
            Color c = Color.FromArgb(argb);
            // A zero alpha in the parsed value maps to Color.Transparent, the same as blank or
            // unparsable text.
            if (c.A != 0)
            {
                return c;
            }
            return Color.Transparent;
        }

        public static Color GetTextColor(this Color aBackColor)
        {
            int thresholdValue = 180;
            // Weighted luma of the background, rounded to an integer in 0..255.
            int BackColorDelta = Convert.ToInt32(aBackColor.R * 0.299 + aBackColor.G * 0.587 + aBackColor.B * 0.114);

            // Black is chosen when luma is above about 75: pure red gives 76, so black text; pure
            // blue gives 29, so white text.
            return (255 - BackColorDelta < thresholdValue) ? Color.Black : Color.White;
        }

        public static Brush GetBrushForTextColor(Color aBackColor)
        {
            // Returns the shared system brushes, which callers must not dispose.
            return (GetTextColor(aBackColor) == Color.White) ? Brushes.White : Brushes.Black;
        }

        public static Color GetRandomColour()
        {
            Color c = default(Color);
            int R = 0;
            int G = 0;
            int B = 0;
            // Repeats until the HSL lightness from GetBrightness is at most 0.65, so pale colours
            // are rejected and only mid to dark colours come out.
            do
            {
                R = RandomNumberGenerator.GetRandomNumber(0, 256);
                G = RandomNumberGenerator.GetRandomNumber(0, 256);
                B = RandomNumberGenerator.GetRandomNumber(0, 256);
                c = Color.FromArgb(R, G, B);
            } while (c.GetBrightness() > 0.65);
            return c;
        }
        public static string GetRandomHTMLColour() { return GetHTMLOfColour(GetRandomColour()); }

        public static string GetRGBCommaStringFromColour(Color aColour)
        {
            return aColour.R.ToString() + "," + aColour.G.ToString() + "," + aColour.B.ToString();
        }

        /// <summary>
        /// Values between the two bounds run from green through yellow at their midpoint to red.
        /// Values outside them get the pure colour of the nearer end at level 230. The bounds may
        /// be given in either order.
        /// </summary>
        public static Color GetGreenRedColourScaleValue(double aGreenValue, double aRedValue, double aValue)
        {
            double bad = Math.Min(aGreenValue, aRedValue);
            double good = Math.Max(aGreenValue, aRedValue);
            // if the value is out of bounds just set to the appropriate colour
            if (aValue < bad)
            {
                return aGreenValue < aRedValue ? Color.FromArgb(255, 0, 230, 0) : Color.FromArgb(255, 230, 0, 0);
            }
            else if (aValue > good)
            {
                return aGreenValue > aRedValue ? Color.FromArgb(255, 0, 230, 0) : Color.FromArgb(255, 230, 0, 0);
            }
            // there should be one colour scale going from yellow to good
            // and one going from red to bad through yellow

            double yellow = aGreenValue - (aGreenValue - aRedValue) / 2d;
            double colourAmount = 0;

            // Example with green 100 and red 0: yellow is 50, and 75 gives 230*(75-100)/(50-100) =
            // 115, so RGB(115, 230, 0). A value of exactly 100 gives 0 here, which is pure green.
            if (aValue > yellow)
            {
                double bestValue = Math.Max(aGreenValue, aRedValue);
                colourAmount = (int)(0 + (230f - 0f) * ((aValue - bestValue) / (yellow - bestValue)));
                return aGreenValue < aRedValue ? Color.FromArgb(255, 230, (int)colourAmount, 0) : Color.FromArgb(255, (int)colourAmount, 230, 0);
            }
            // Same example: 25 gives 230*25/50 = 115, so RGB(230, 115, 0), an orange. A value of
            // exactly 50 lands here with 230, giving yellow RGB(230, 230, 0).
            double worstvalue = Math.Min(aGreenValue, aRedValue);
            colourAmount = (int)(0 + (230f - 0f) * ((aValue - worstvalue) / (yellow - worstvalue)));
            return aGreenValue > aRedValue ? Color.FromArgb(255, 230, (int)colourAmount, 0) : Color.FromArgb(255, (int)colourAmount, 230, 0);
        }
    }
}
