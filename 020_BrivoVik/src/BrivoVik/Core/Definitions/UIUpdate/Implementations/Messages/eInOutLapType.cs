/*
 * In or out lap; In_Lap_Type and InLapTime are aliases of InLap.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum eInOutLapType
    {
        InLap,
        OutLap,
        In_Lap_Type = InLap,
        InLapTime = InLap,
    }
}
