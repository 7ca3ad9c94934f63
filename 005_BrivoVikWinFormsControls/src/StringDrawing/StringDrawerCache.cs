/*
 * Caches a string together with its measured pixel size and the font size it was measured at, and
 * draws or measures it with the typographic string format. Setting StringValue to a different
 * value sets RecalculationRequired. A caller then runs SetDimensions, which refreshes Width,
 * Height and FontSize and clears the flag.
 */
using System.Drawing;

namespace BrivoVik.WinFormsControls.StringDrawing;

public class StringDrawerCache : IStringDrawerCache
{
    public StringDrawerCache()
    {
    }

    public StringDrawerCache(string value)
    {
        StringValue = value;
    }

    private string myStringValue = "";

    public string StringValue
    {
        get => myStringValue;
        set
        {
            if (value != myStringValue)
            {
                myStringValue = value;
                RecalculationRequired = true;
            }
        }
    }

    /// <summary>
    /// Width and Height stay at -1 until SetDimensions measures the string or a caller sets them
    /// directly.
    /// </summary>
    private int myWidth = -1;

    public int Width
    {
        get => myWidth;
        set
        {
            if (value != myWidth)
                myWidth = value;
        }
    }

    private int myHeight = -1;

    public int Height
    {
        get => myHeight;
        set
        {
            if (value != myHeight)
                myHeight = value;
        }
    }

    public float FontSize { get; set; }

    public bool RecalculationRequired { get; set; }

    public void SetDimensions(Graphics aGraphics, Font aFont)
    {
        FontSize = aFont.Size;
        // 10000 is the layout width passed to MeasureString. The results are cut to whole pixels,
        // so a measured width of 42.8 is stored as 42.
        var size = aGraphics.MeasureString(myStringValue, aFont, 10000, StringFormat.GenericTypographic);
        myWidth = (int)size.Width;
        myHeight = (int)size.Height;

        RecalculationRequired = false;
    }

    public void DrawString(Graphics aGraphics, Font aFont, Point aLocation, Color aTextColour)
    {
        using var brush = new SolidBrush(aTextColour);
        aGraphics.DrawString(myStringValue, aFont, brush, aLocation, StringFormat.GenericTypographic);
    }

    public SizeF MeasureString(Graphics aGraphics, Font aFont) =>
        aGraphics.MeasureString(myStringValue, aFont, 10000, StringFormat.GenericTypographic);
}
