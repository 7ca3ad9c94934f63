/*
 * Sets a car's overall and class positions in one message, along with a fixed-position flag, under
 * the keys cid, op, cp and fp. The string-based serialization methods throw NotSupportedException.
 */
using GalveZa.Core.Definitions.Communication.Messages;
using System.Text.Json.Serialization;

namespace BrivoVik.Core.Definitions.Communication.Implementation.Messages;

[TimingMessage(PositionUpdateMessage.ReP)]
public class PositionUpdateMessage : BaseTimingMessage
{
    public const string ReP = "$POS";

    [JsonPropertyName("cid")]
    public string CarID { get; set; }

    /// <summary>
    /// Both positions are non-nullable ints, so an unset position reads 0 rather than missing.
    /// </summary>
    [JsonPropertyName("op")]
    public int OverallPosition { get; set; }

    [JsonPropertyName("cp")]
    public int ClassPosition { get; set; }

    [JsonPropertyName("fp")]
    public bool FixedPosition { get; set; }

    public PositionUpdateMessage() { }

    public PositionUpdateMessage(string carID, int overallPosition, int classPosition, bool fixedPosition)
    {
        CarID = carID;
        OverallPosition = overallPosition;
        ClassPosition = classPosition;
        FixedPosition = fixedPosition;
    }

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
