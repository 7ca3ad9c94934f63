/*
 * Per-lap gap graph item: read-only lap number, settable timing, offset and yellow flag.
 */
namespace BrivoVik.WinFormsControls.Graphing;

public interface IGapGraphCategoryItem
{
    int LapNumber { get; }
    double BestElapsedTime { get; set; }
    double Offset { get; set; }
    bool IsYellow { get; set; }
}
