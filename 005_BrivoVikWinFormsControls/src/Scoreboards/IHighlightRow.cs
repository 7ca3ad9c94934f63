/*
 * Row highlight state: a highlight flag plus the row colour.
 */
using System.Drawing;

namespace BrivoVik.WinFormsControls.Scoreboards;

public interface IHighlightRow
{
    bool IsRowHightLighted { get; set; }
    Color RowColour { get; set; }
}
