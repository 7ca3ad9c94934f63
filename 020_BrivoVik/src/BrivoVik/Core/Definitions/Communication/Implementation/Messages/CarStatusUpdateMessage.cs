/*
 * Confirms a car's status change: a car ID and an eCarStatus value under the keys cid and cs.
 * SerializeMessage and DeserializeMessage both throw NotSupportedException.
 */
using BrivoVik.Core.Definitions.Enums;
using GalveZa.Core.Definitions.Communication.Messages;
using System;
using System.Net.WebSockets;
using System.Text.Json.Serialization;

namespace BrivoVik.Core.Definitions.Communication.Implementation.Messages;

[TimingMessage(CarStatusUpdateMessage.ReCSU)]
public class CarStatusUpdateMessage : BaseTimingMessage
{
    /// <summary>
    /// Allows confirming that a car has been set to awaiting pit or in the garage.
    /// </summary>
    public const string ReCSU = "CSU";

    /// <summary>
    /// Leaves CarID null and CarStatus at the enum's zero value until they are set.
    /// </summary>
    public CarStatusUpdateMessage()
    {
    }

    public CarStatusUpdateMessage(string carID, eCarStatus carStatus)
    {
        CarID = carID;
        CarStatus = carStatus;
    }

    [JsonPropertyName("cid")]
    public string CarID { get; set; }

    [JsonPropertyName("cs")]
    public eCarStatus CarStatus { get; set; }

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
