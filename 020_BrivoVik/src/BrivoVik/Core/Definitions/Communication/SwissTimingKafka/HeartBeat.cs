using System;

namespace BrivoVik.Core.Definitions.Communication.SwissTimingKafka;

/// <summary>
/// The client's heartbeat, sent as JSON to the HeartBeats topic.
/// </summary>
public class HeartBeat
{
    public string ClientId { get; set; }

    public DateTimeOffset Timestamp { get; set; }
}
