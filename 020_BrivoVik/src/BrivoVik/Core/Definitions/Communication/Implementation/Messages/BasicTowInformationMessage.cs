using System.Text.Json.Serialization;
using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.Definitions.Communication.Implementation.Messages;

/// <summary>
/// Will contain the best lap time update and the best lap number
/// which is not associated to towed lap times.
/// </summary>
[TimingMessage(BasicTowInformationMessage.BTowMessageType)]
public class BasicTowInformationMessage : BaseTimingMessage
{
    public const string BTowMessageType = "$BTOW";

    [JsonPropertyName("cid")]
    public string CarID { get; set; }

    /// <summary>
    /// What would be the position without the towing times included
    /// </summary>
    [JsonPropertyName("ntp")]
    public int? NonTowPosition { get; set; }

    [JsonPropertyName("ntbln")]
    public int? NonTowBestLapNumber { get; set; }

    [JsonPropertyName("ntblt")]
    public double? NonTowBestLapTime { get; set; }

    public BasicTowInformationMessage()
    {

    }

    /// <summary>
    /// Null arguments stay null, meaning no value rather than lap 0 or a zero time; nothing here
    /// puts in a default.
    /// </summary>
    public BasicTowInformationMessage(string carId, int? nonTowPosition, int? nonTowBestLapNumber, double? nonTowBestLapTime)
    {
        CarID = carId;
        NonTowPosition = nonTowPosition;
        NonTowBestLapNumber = nonTowBestLapNumber;
        NonTowBestLapTime = nonTowBestLapTime;
    }

    /// <summary>
    /// Both string-array methods throw; the message is only carried as JSON through its properties.
    /// </summary>
    public override string SerializeMessage()
    {
        throw new NotSupportedException();
    }

    public override bool DeserializeMessage(string[] messageParams)
    {
        throw new NotSupportedException();
    }
}
