/*
 * Reports one car's distance along the track as a double, with a safety car flag, under the keys
 * cid, td and isc. Both string-based serialization methods throw NotSupportedException.
 */
using System.Text.Json.Serialization;
using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.Definitions.Communication.Messages;

[TimingMessage(MessageType)]
public class CarTrackDistanceMessage : BaseTimingMessage
{
    public const string MessageType = "TD";

    public CarTrackDistanceMessage() { }

    /// <summary>
    /// IsSafetyCar isn't a parameter, so it stays false unless set afterward.
    /// </summary>
    public CarTrackDistanceMessage(string carId, double trackDistance)
    {
        this.CarID         = carId;
        this.TrackDistance = trackDistance;
    }

    [JsonPropertyName("cid")]
    public string CarID { get; set; }

    [JsonPropertyName("td")]
    public double TrackDistance { get; set; }

    [JsonPropertyName("isc")]
    public bool IsSafetyCar { get; set; }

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
