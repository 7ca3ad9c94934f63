namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum eRaceLengthMode
    {
        ByLaps,
        ByTimePlusOneLap,
        Distance,
        DistanceAndTimeLimited,
        eRM_LapsExtraLap,
        eRM_TimeExtraLap,
        eRM_TimePlusOneLap,
        Extend,
        LapsToGo,
        RaceComplete,
        TimeLimCutOffTime,
        TimeLimitedAverageSpeed,
        TimeLimitedNumberOfLaps,
        // A race over a number of laps (ByLaps, 0, the settings' default), a timed race and a timed
        // race plus one lap, under the names the feeds set and the estimator reads.
        DistanceLimited = ByLaps,
        Laps = ByLaps,
        eRM_Laps = ByLaps,
        NumberOfLaps = ByLaps,
        Timed = TimeLimCutOffTime,
        ByTime = TimeLimCutOffTime,
        TimedPlusOneLap = eRM_TimePlusOneLap,
    }
}
