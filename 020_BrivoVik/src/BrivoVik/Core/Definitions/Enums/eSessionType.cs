namespace BrivoVik.Core.Definitions.Enums
{
    public enum eSessionType
    {
        Undefined,
        Green,
        NonMotorsport,
        Other,
        Practice,
        Qualifying,
        QualifyingOrPractice,
        Race,
        TimedSession,
        // The names the feeds set, joined to the type the session reads (race or practice mode).
        RACE_SESSION = Race,
        eRace = Race,
        HeatRace = Race,
        RaceSession = Race,
        PRACTICE_SESSION = Practice,
        P1Practice = Practice,
        Training = Practice,
        eQualifying = Qualifying,
        Qualification = Qualifying,
        Qualify = Qualifying,
        RoadQual = Qualifying,
        OvalQual = Qualifying,
        Timed = TimedSession,
        OTHER_SESSION = Other,
        Unknown = Undefined,
        eUnknown = Undefined,
    }
}
