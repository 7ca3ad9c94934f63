/*
 * Reports a deleted lap for one car. It holds the lap number, the time of day, the session time
 * and a cancel flag under short JSON keys. Both string-based serialization methods throw
 * NotSupportedException.
 */
using GalveZa.Core.Definitions.Communication.Messages;
using System;
using System.Net.WebSockets;
using System.Text.Json.Serialization;

namespace BrivoVik.Core.Definitions.Communication.Implementation.Messages;

[TimingMessage(DeletedLapMessage.ReDL)]
public class DeletedLapMessage : BaseTimingMessage
{
    public const string ReDL = "$DL";

    [JsonPropertyName("cid")]
    public string CarID { get; set; }

    [JsonPropertyName("ln")]
    public int LapNumber { get; set; }

    [JsonPropertyName("tod")]
    public DateTime TimeOfDay { get; set; }

    [JsonPropertyName("st")]
    public double SessionTime { get; set; }

    [JsonPropertyName("can")]
    public bool IsCancelled { get; set; }

    public DeletedLapMessage() { }

    /// <summary>
    /// Sets every property except IsCancelled, which stays false on objects built this way.
    /// </summary>
    public DeletedLapMessage(string carId, int lapNumber, DateTime timeOfDay, double sessionTime)
    {
        CarID = carId;
        LapNumber = lapNumber;
        TimeOfDay = timeOfDay;
        SessionTime = sessionTime;
    }

    public override string SerializeMessage()
    {
        throw new NotSupportedException();
    }

    public override bool DeserializeMessage(string[] messageParams)
    {
        throw new NotSupportedException();
    }
}
