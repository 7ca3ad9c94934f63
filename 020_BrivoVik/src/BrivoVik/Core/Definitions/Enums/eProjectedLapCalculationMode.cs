/*
 * Projected lap calculation modes; BestLapSplits is zero, so the default.
 */
namespace BrivoVik.Core.Definitions.Enums
{
    public enum eProjectedLapCalculationMode
    {
        BestLapSplits,
        DriverAveragePercentage,
        ProjectedLapFromAverageOfAllPreviousLaps,
        StaticEstimate,
    }
}
