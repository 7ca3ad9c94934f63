using BrivoVik.Core.Definitions.Enums;
using GalveZa.Core.Definitions.Communication.Messages;
using System;
using System.Net.WebSockets;
using System.Text.Json.Serialization;

namespace BrivoVik.Core.Definitions.Communication.Implementation.Messages;

/// <summary>
/// Stores the standings for each car. Not the class ranking. 
/// Leads to out of bounds exception in tower view when no class position. This is due to the old design. Future records can use the IndyCarQualifyingMessage
/// </summary>
[TimingMessage(TimingFeedResultsMessage.ReQ)]
public class TimingFeedResultsMessage : BaseTimingMessage
{
    public const string ReQ = "$TR";

    public TimingFeedResultsMessage() { }

    /// <summary>
    /// Overall and class standings travel together. Each argument maps one to one, and any of them
    /// may be null.
    /// </summary>
    public TimingFeedResultsMessage(string carId, int? position, int? positionInClass, double? bestLapTime, double? gapToLeader, double? gapToClassLeader)
    {
        CarId = carId;
        Position = position;
        PositionInClass = positionInClass;
        BestLapTime = bestLapTime;
        GapToLeader = gapToLeader;
        GapToClassLeader = gapToClassLeader;
    }

    [JsonPropertyName("cid")]
    public string CarId { get; set; }

    /// <summary>
    /// All standings values are nullable. A car with no class position keeps PositionInClass null,
    /// the case the class summary warns about.
    /// </summary>
    [JsonPropertyName("p")]
    public int? Position { get; set; }

    [JsonPropertyName("pic")]
    public int? PositionInClass { get; set; }

    [JsonPropertyName("blt")]
    public double? BestLapTime { get; set; }

    [JsonPropertyName("gtl")]
    public double? GapToLeader { get; set; }

    [JsonPropertyName("gtcl")]
    public double? GapToClassLeader { get; set; }

    #region Do not use
    public override bool DeserializeMessage(string[] messageParams)
    {
        throw new NotSupportedException();
    }

    public override string SerializeMessage()
    {
        throw new NotSupportedException();
    }
    #endregion
}
