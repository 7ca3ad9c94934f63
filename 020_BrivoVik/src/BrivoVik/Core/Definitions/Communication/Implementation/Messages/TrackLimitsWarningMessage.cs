using GalveZa.Core.Definitions.Communication.Messages;
using System.Text.Json.Serialization;

namespace BrivoVik.Core.Definitions.Communication.Implementation.Messages;

/// <summary>
/// Used for track limits warning.
/// </summary>
[TimingMessage(TrackLimitsWarningMessage.ReTLWs)]
public class TrackLimitsWarningMessage : BaseTimingMessage
{
    public const string ReTLWs = "$TLWs";

    [JsonPropertyName("cid")]
    public string CarID { get; set; }

    /// <summary>
    /// Fractional seconds of current session.
    /// <br />Cannot be derived from day time because it is reset for cumulative sessions or any other reasons.
    /// </summary>
    [JsonPropertyName("st")]
    public double? SessionTime { get; set; }

    /// <summary>
    /// TimeOfDay in fractional seconds.
    /// </summary>
    [JsonPropertyName("dt")]
    public double? DayTime { get; set; }

    /// <summary>
    /// Location, WarningType and Comment are free text; nothing here checks them.
    /// </summary>
    [JsonPropertyName("loc")]
    public string Location { get; set; }

    [JsonPropertyName("wt")]
    public string WarningType { get; set; }

    [JsonPropertyName("c")]
    public string Comment { get; set; }

    /// <summary>
    /// Determines if the marking should be reset / cleared.
    /// </summary>
    [JsonPropertyName("r")]
    public bool Reset { get; set; }

    /// <summary>
    /// True if the lap must be removed, false otherwise
    /// </summary>
    [JsonPropertyName("del")]
    public bool Delete { get; set; }

    /// <summary>
    /// True if the deleted lap should be sent to the transmission system in terminal 1, false otherwise
    /// </summary>
    public bool EmitDeletedLap { get; set; }

    /// <summary>
    /// Index to allow having multiple track limits per location, or use a different setting for the UI
    /// </summary>
    [JsonPropertyName("idx")]
    public int Index { get; set; } = -1;


    /// <summary>
    /// Reset, Delete and EmitDeletedLap start false, and Index starts at -1. EmitDeletedLap has no
    /// JsonPropertyName, so System.Text.Json writes it under its full name.
    /// </summary>
    public TrackLimitsWarningMessage() { }

    /// <summary>
    /// Sets only Reset; CarID, the times and Location stay null.
    /// </summary>
    public TrackLimitsWarningMessage(bool isReset)
    {
        this.Reset = isReset;
    }

    /// <summary>
    /// Reset, Delete, EmitDeletedLap and Index are not arguments and keep their defaults unless set
    /// afterwards.
    /// </summary>
    public TrackLimitsWarningMessage(string carId, double? sessionTime, double? daytime, string location, string warningType, string comment)
    {
        CarID = carId;
        SessionTime = sessionTime;
        DayTime = daytime;
        Location = location;
        WarningType = warningType;
        Comment = comment;
    }

    #region Do not use
    public override string SerializeMessage()
    {
        throw new NotSupportedException();
    }

    public override bool DeserializeMessage(string[] messageParams)
    {
        throw new NotSupportedException();
    }
    #endregion
}
