using System.Collections.Generic;

namespace BrivoVik.Core.Definitions.Communication.SwissTimingKafka;

/// <summary>
/// One competitor of a session's competitor list. Classes, Team, Car and Drivers may be null when
/// a payload omits them.
/// </summary>
public class SessionCompetitor : SessionItemBase
{
    public string Id { get; set; }

    public CompetitorType Type { get; set; }

    public string Bib { get; set; }

    public string DeviceId { get; set; }

    public string[] Classes { get; set; }

    public CompetitorTeam Team { get; set; }

    public CompetitorCar Car { get; set; }

    public List<CompetitorDriver> Drivers { get; set; }

    /// <summary>
    /// Blue competitors are left out of the entry list by the parser.
    /// </summary>
    public enum CompetitorType
    {
        None,
        Blue
    }

    public class CompetitorTeam
    {
        public string Name { get; set; }
    }

    public class CompetitorCar
    {
        public string Type { get; set; }
    }

    public class CompetitorDriver
    {
        public string Id { get; set; }

        public string FirstName { get; set; }

        public string LastName { get; set; }

        public string ShortName { get; set; }
    }
}
