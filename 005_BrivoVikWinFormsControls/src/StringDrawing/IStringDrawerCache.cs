/*
 * String drawing contract holding a string value, font size and RecalculationRequired flag;
 * SetDimensions and MeasureString take a Graphics and Font, while Width and Height are read-only.
 */
using System.Drawing;

namespace BrivoVik.WinFormsControls.StringDrawing;

public interface IStringDrawerCache
{
    float FontSize { get; set; }
    int Height { get; }
    bool RecalculationRequired { get; set; }
    string StringValue { get; set; }
    int Width { get; }

    void DrawString(Graphics aGraphics, Font aFont, Point aLocation, Color aTextColour);

    void SetDimensions(Graphics aGraphics, Font aFont);
    SizeF MeasureString(Graphics aGraphics, Font aFont);
}
