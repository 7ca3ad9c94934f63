/*
 * Stint length limits; Laps and LapLimited are separate values.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum eStintLengthLimit
    {
        ElmsGtc,
        LapLimited,
        Laps,
        Off,
        TimeLimited,
    }
}
