/*
 * Carries many car GPS points in one message: a receive time plus a list of CarGpsPoint. Each
 * point uses the same short JSON keys as CarGpsPointMessage. SerializeMessage and
 * DeserializeMessage throw NotSupportedException, so the System.Text.Json attributes give the only
 * working form. Clone copies the list and then each point in it, so the copy's list, points and
 * OtherData dictionaries can change without affecting the original.
 */
using System.Text.Json.Serialization;
using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.Definitions.Communication.Implementation.Messages;

[TimingMessage(MessageType)]
public class BulkCarGpsPointMessage : BaseTimingMessage
{
    public const string MessageType = "BCGP";

    [JsonPropertyName("rt")]
    public DateTime ReceiveTime { get; set; }

    [JsonPropertyName("cgps")]
    public List<CarGpsPoint> GpsPoints { get; set; }

    public BulkCarGpsPointMessage()
    {
    }

    /// <summary>
    /// Stores the caller's list reference as is, so later changes to that list show through this
    /// message; Clone gives an independent copy.
    /// </summary>
    public BulkCarGpsPointMessage(DateTime receiveTime, List<CarGpsPoint> gpsPoints)
    {
        this.ReceiveTime = receiveTime;
        this.GpsPoints = gpsPoints;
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

    /// <summary>
    /// ConvertAll builds a new list of the same length. p?.Clone() keeps null entries as null, and
    /// a null GpsPoints stays null. MessageTime, from the base type, is copied across.
    /// </summary>
    public BulkCarGpsPointMessage Clone()
    {
        return new BulkCarGpsPointMessage
        {
            MessageTime = this.MessageTime,
            ReceiveTime = this.ReceiveTime,
            GpsPoints = GpsPoints == null ? null : GpsPoints.ConvertAll<CarGpsPoint>(p => p?.Clone())
        };
    }
}

public class CarGpsPoint
{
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

    /// <summary>
    /// GPSType "rgps", Validity All and OtherData as an empty dictionary hold unless a constructor
    /// or assignment replaces them.
    /// </summary>
    [JsonPropertyName("gt")]
    public string GPSType { get; set; } = "rgps";

    [JsonPropertyName("val")]
    public eGpsPointValidity Validity { get; set; } = eGpsPointValidity.All;

    [JsonPropertyName("od")]
    public Dictionary<string, double?> OtherData { get; set; } = new Dictionary<string, double?>();

    public CarGpsPoint() { }

    /// <summary>
    /// Leaves Validity at All; the next overload is the one that sets it. Passing null for
    /// otherData replaces the empty default with null.
    /// </summary>
    public CarGpsPoint(string carID, double latitude, double longitude, double speed, bool storePointInDatabase, bool linkToLap, bool isSafetyCar, string gpsType, Dictionary<string, double?> otherData)
    {
        this.CarID               = carID;
        this.Latitude            = latitude;
        this.Longitude           = longitude;
        this.Speed               = speed;
        this.StorePointInDatabase= storePointInDatabase;
        this.LinkToLap           = linkToLap;
        this.IsSafetyCar         = isSafetyCar;
        this.GPSType             = gpsType;
        this.OtherData           = otherData;
    }

    public CarGpsPoint(string carID, double latitude, double longitude, double speed, bool storePointInDatabase, bool linkToLap, bool isSafetyCar, string gpsType, eGpsPointValidity validity, Dictionary<string, double?> otherData)
    {
        this.CarID                = carID;
        this.Latitude             = latitude;
        this.Longitude            = longitude;
        this.Speed                = speed;
        this.StorePointInDatabase = storePointInDatabase;
        this.LinkToLap            = linkToLap;
        this.IsSafetyCar          = isSafetyCar;
        this.GPSType              = gpsType;
        this.Validity             = validity;
        this.OtherData            = otherData;
    }

    /// <summary>
    /// OtherData gets a new dictionary with the same entries, and its nullable double values are
    /// copied by value, so edits to either dictionary don't reach the other.
    /// </summary>
    public CarGpsPoint Clone()
    {
        return new CarGpsPoint
        {
            CarID                = this.CarID,
            Latitude             = this.Latitude,
            Longitude            = this.Longitude,
            Speed                = this.Speed,
            StorePointInDatabase = this.StorePointInDatabase,
            LinkToLap            = this.LinkToLap,
            IsSafetyCar          = this.IsSafetyCar,
            GPSType              = this.GPSType,
            Validity             = this.Validity,
            OtherData            = this.OtherData == null ? null : new Dictionary<string, double?>(this.OtherData)
        };
    }
}
