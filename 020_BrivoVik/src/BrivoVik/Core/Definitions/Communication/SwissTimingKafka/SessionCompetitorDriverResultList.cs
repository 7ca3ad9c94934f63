/*
 * Adds nothing to SessionListBase; it only fixes the item type.
 */
namespace BrivoVik.Core.Definitions.Communication.SwissTimingKafka;

public class SessionCompetitorDriverResultList : SessionListBase<SessionCompetitorDriverResult> { }
