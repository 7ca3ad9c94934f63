namespace BrivoVik.Core.Definitions.Communication.SwissTimingKafka;

public class SessionEventList : SessionListBase<SessionEvent>
{
    /// <summary> <c>true</c> when all events of the session are to be dropped </summary>
    public bool IsClear { get; set; }
}
