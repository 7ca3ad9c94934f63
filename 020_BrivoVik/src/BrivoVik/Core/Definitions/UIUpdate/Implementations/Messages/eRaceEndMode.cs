namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum eRaceEndMode
    {
        Distance,
        Duration,
        LapBased,
        Laps,
        LapsAndTime,
        TimeBased,
    }
}
