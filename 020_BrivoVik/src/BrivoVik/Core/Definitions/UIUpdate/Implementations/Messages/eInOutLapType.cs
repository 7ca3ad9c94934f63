namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum eInOutLapType
    {
        In_Lap_Type,
        InLap,
        InLapTime,
        OutLap,
    }
}
