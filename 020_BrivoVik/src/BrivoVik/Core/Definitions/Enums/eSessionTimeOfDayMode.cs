/*
 * Thirteen distinct values with no aliases, so similar names such as Unix and NumericUnixTimestamp
 * never compare equal; Chrono is zero.
 */
namespace BrivoVik.Core.Definitions.Enums
{
    public enum eSessionTimeOfDayMode
    {
        Chrono,
        eSTODM_NoSessionStartTimeOfDay,
        HourMinSec,
        NumericUnixTimestamp,
        RealTimeOfDay,
        SecondsSinceMidnight,
        SessionDurationOnly,
        SessionStartTime,
        Stopped,
        Unix,
        UseCurrentTimeOfDay,
        UTCSeconds,
        UTCTimeOfDay,
    }
}
