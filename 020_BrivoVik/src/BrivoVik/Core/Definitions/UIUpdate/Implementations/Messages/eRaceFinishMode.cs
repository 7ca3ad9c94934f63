/*
 * How a race finishes; Default is zero, the unset value.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum eRaceFinishMode
    {
        Default,
        DistanceLimited,
        eRFM_NumberOfLaps,
        NotFinished,
        TimeLimited,
    }
}
