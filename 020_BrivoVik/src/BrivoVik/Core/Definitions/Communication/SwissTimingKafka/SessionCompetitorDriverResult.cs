namespace BrivoVik.Core.Definitions.Communication.SwissTimingKafka;

/// <summary>
/// A driver's result within a competitor; the parser keeps these only as reinit state.
/// </summary>
public class SessionCompetitorDriverResult : SessionItemBase
{
}
