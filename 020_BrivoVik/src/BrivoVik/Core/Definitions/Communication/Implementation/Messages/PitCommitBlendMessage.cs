/*
 * Pairs a car ID with an ePitCommitAction and an elapsed time under the keys cid, pca and et. Both
 * string-based serialization methods throw NotSupportedException.
 */
using BrivoVik.Core.Definitions.Enums;
using GalveZa.Core.Definitions.Communication.Messages;
using System;
using System.Net.WebSockets;
using System.Text.Json.Serialization;

namespace BrivoVik.Core.Definitions.Communication.Implementation.Messages;

[TimingMessage(PitCommitBlendMessage.RePCB)]
public class PitCommitBlendMessage : BaseTimingMessage
{
    public const string RePCB = "$PCB";

    [JsonPropertyName("cid")]
    public string CarID { get; set; }

    [JsonPropertyName("pca")]
    public ePitCommitAction PitCommitAction { get; set; }

    [JsonPropertyName("et")]
    public double ElapsedTime { get; set; }

    public PitCommitBlendMessage()
    {
    }

    /// <summary>
    /// Sets all three properties; the parameterless constructor leaves CarID null and ElapsedTime
    /// at 0.
    /// </summary>
    public PitCommitBlendMessage(string carId, ePitCommitAction pitCommitAction, double elapsedTime)
    {
        CarID = carId;
        PitCommitAction = pitCommitAction;
        ElapsedTime = elapsedTime;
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
