namespace BrivoVik.Core.Definitions.Enums
{
    /// <summary>
    /// The callers compare these by value (e.g. "> None", "> PersonalBestLap", "> CategoryBestTime",
    /// ">= CarPositionOverall"), so each name stands at the level of the best it reports: no best
    /// below zero, then stint (0, the value a stint-level competitor item returns by default),
    /// driver, car, the category threshold, class, and overall/session bests.
    /// </summary>
    public enum eBestType
    {
        Worse = -3,
        None = -2,
        NotSet = -2,
        NoBest = -1,

        Stint = 0,
        BestLapForStint = 0,
        DriverStint = 0,
        BestRollingLap = 0,
        lap = -1, // the lap overview's level below a stint best (it degrades stint bests to it)
        Sector = 0,

        Driver = 1,
        DriverBestLap = 1,
        BestLapForDriver = 1,
        NewDriverBest = 1,
        DriverSession = 1,
        PersonalFastest = 1,
        PersonalBestLap = 1,
        ePersonaleBest = 1,
        PersonalBest = 1,

        CarPositionOverall = 2,
        Car = 2,
        bestCar = 2,
        CarBest = 2,
        CarBestLap = 2,
        BestLapForCar = 2,
        CarSession = 2,
        CarOverallFastest = 2,
        OverallFastest = 2,
        BestLap = 2,
        FastestLap = 2,

        CategoryBestTime = 3,

        Category = 4,
        Class = 4,
        ClassBest = 4,
        ClassBestLap = 4,
        BestLapInClass = 4,
        bestInClass = 4,
        ClassSession = 4,
        BestClassOverall = 4,
        CategoryBest = 4,

        Overall = 5,
        OverallBestTime = 5,
        BestOverall = 5,
        BestLapOverall = 5,
        OverallSession = 5,
        BestInSession = 5,
        NewSessionBest = 5,
        BestCurrentSessionLap = 5,
        EventBest = 5,
    }
}
