/*
 * Per-car tow analysis row: settable best-no-tow time and position as TimeDataType, plus a method
 * accepting TowSectionCrossingItem crossings.
 */
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.Scoreboards;

namespace BrivoVik.WinFormsControls.TowAnalysis;

public interface ITowAnalysisDataContainer
{
    TimeDataType BestNoTow { get; set; }
    TimeDataType NoTowPosition { get; set; }
    string CarID { get; }

    void AddCrossing(TowSectionCrossingItem crossingItem);
}
