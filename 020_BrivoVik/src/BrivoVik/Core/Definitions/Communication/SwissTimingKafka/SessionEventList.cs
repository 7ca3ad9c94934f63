namespace BrivoVik.Core.Definitions.Communication.SwissTimingKafka;

public class SessionEventList : SessionListBase<SessionEvent> { }
