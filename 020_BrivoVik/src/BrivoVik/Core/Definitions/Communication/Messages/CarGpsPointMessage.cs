/*
 * Carries a single car GPS point using the same short JSON keys as CarGpsPoint, plus a receive
 * time and a session time. The three constructors differ in what they leave at defaults. The first
 * sets GPSType and forces LinkToLap true but keeps OtherData empty. The other two keep GPSType
 * "rgps" and take OtherData and LinkToLap from the caller, and only the last sets Validity.
 * SerializeMessage and DeserializeMessage throw NotSupportedException.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;
using BrivoVik.Core.Definitions.Communication.Implementation.Messages;
using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.Definitions.Communication.Messages;

[TimingMessage(MessageType)]
public class CarGpsPointMessage : BaseTimingMessage, ISessionTimeMessage
{
    /// <summary>
    /// Allows identifying a general GPS point received
    /// <br/>Value must not consist of more than 4 characters
    /// </summary>
    public const string MessageType = "GP";

    public CarGpsPointMessage() { }

    public CarGpsPointMessage(DateTime aReceiveTime, string aCarID, double aLatitude, double aLongitude, double aSpeed, bool aStorePointInDatabase, bool anIsSafetyCar, string aGPSType)
    {
        ReceiveTime              = aReceiveTime;
        CarID                    = aCarID;
        Latitude                 = aLatitude;
        Longitude                = aLongitude;
        Speed                    = aSpeed;
        StorePointInDatabase     = aStorePointInDatabase;
        IsSafetyCar              = anIsSafetyCar;
        GPSType                  = aGPSType;
        // LinkToLap is set to true here without a parameter; the overloads below take it from the
        // caller.
        LinkToLap                = true;
    }

    public CarGpsPointMessage(DateTime aReceiveTime, string aCarID, double aLatitude, double aLongitude, double aSpeed, bool aStorePointInDatabase, bool anIsSafetyCar, bool linkToLap, Dictionary<string, double?> otherData)
    {
        ReceiveTime          = aReceiveTime;
        CarID                = aCarID;
        Latitude             = aLatitude;
        Longitude            = aLongitude;
        Speed                = aSpeed;
        StorePointInDatabase = aStorePointInDatabase;
        IsSafetyCar          = anIsSafetyCar;
        // Passing null replaces the empty default dictionary with null.
        OtherData            = otherData;
        LinkToLap            = linkToLap;
    }

    public CarGpsPointMessage(DateTime aReceiveTime, string aCarID, double aLatitude, double aLongitude, double aSpeed, bool aStorePointInDatabase, bool anIsSafetyCar, bool linkToLap, eGpsPointValidity validity, Dictionary<string, double?> otherData)
    {
        ReceiveTime          = aReceiveTime;
        CarID                = aCarID;
        Latitude             = aLatitude;
        Longitude            = aLongitude;
        Speed                = aSpeed;
        StorePointInDatabase = aStorePointInDatabase;
        IsSafetyCar          = anIsSafetyCar;
        OtherData            = otherData;
        LinkToLap            = linkToLap;
        Validity             = validity;
    }

    /// <summary>
    /// Has no initializer, so the parameterless constructor leaves it at DateTime.MinValue.
    /// </summary>
    [JsonPropertyName("rt")]
    public DateTime ReceiveTime { get; set; }

    [JsonPropertyName("cid")]
    public string CarID { get; set; }

    [JsonPropertyName("lat")]
    public double Latitude { get; set; }

    [JsonPropertyName("lon")]
    public double Longitude { get; set; }

    [JsonPropertyName("spd")]
    public double Speed { get; set; }

    [JsonPropertyName("s")]
    public bool StorePointInDatabase { get; set; }

    [JsonPropertyName("ltl")]
    public bool LinkToLap { get; set; }

    [JsonPropertyName("sc")]
    public bool IsSafetyCar { get; set; }

    [JsonPropertyName("gt")]
    public string GPSType { get; set; } = "rgps";

    [JsonPropertyName("val")]
    public eGpsPointValidity Validity { get; set; } = eGpsPointValidity.All;

    [JsonPropertyName("od")]
    public Dictionary<string, double?> OtherData { get; set; } = new Dictionary<string, double?>();

    /// <summary>
    /// No constructor sets SessionTime, so it stays -1 until assigned, and
    /// ValidForReplayTimeCalculation treats -1 as unset.
    /// </summary>
    [JsonPropertyName("st")]
    public double SessionTime { get; set; } = -1;

    /// <summary>
    /// True only for a SessionTime of 0 or more: 0 or 12.5 gives true, and the default -1 gives
    /// false. JsonIgnore keeps this derived value out of the JSON.
    /// </summary>
    [JsonIgnore]
    public bool ValidForReplayTimeCalculation { get => this.SessionTime >= 0; }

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
