namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum eRaceLengthMode
    {
        ByLaps,
        ByTime,
        ByTimePlusOneLap,
        Distance,
        DistanceAndTimeLimited,
        DistanceLimited,
        eRM_Laps,
        eRM_LapsExtraLap,
        eRM_TimeExtraLap,
        eRM_TimePlusOneLap,
        Extend,
        Laps,
        LapsToGo,
        NumberOfLaps,
        RaceComplete,
        Timed,
        TimedPlusOneLap,
        TimeLimCutOffTime,
        TimeLimitedAverageSpeed,
        TimeLimitedNumberOfLaps,
    }
}
