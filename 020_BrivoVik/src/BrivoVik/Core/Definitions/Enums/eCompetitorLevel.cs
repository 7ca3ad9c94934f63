/*
 * Competitor levels numbered in declaration order; None is zero, the value an unset field holds.
 */
namespace BrivoVik.Core.Definitions.Enums
{
    public enum eCompetitorLevel
    {
        None,
        Car,
        CarData,
        CarLevel,
        Class,
        Driver,
        DriverInCarInStint,
        DriverLevel,
        eCompetitor,
        eRed,
        freshCeB,
        Session,
        Stint,
    }
}
