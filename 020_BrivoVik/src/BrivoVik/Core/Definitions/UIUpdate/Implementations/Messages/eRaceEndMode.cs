namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum eRaceEndMode
    {
        LapBased,
        TimeBased,
        // The estimated race's end (by laps or by time) under the names the session clock and the
        // overview read.
        Distance = LapBased,
        Laps = LapBased,
        Duration = TimeBased,
        LapsAndTime = TimeBased,
    }
}
