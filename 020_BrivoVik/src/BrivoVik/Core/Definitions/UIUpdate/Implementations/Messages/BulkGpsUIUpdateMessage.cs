/*
 * Bundles many GPS points received at one time into a single UI update message. Each point carries
 * a car's position, speed, GPS type, safety-car flag, validity and a dictionary of further
 * nullable values.
 */
using System;
using System.Collections.Generic;
using BrivoVik.Core.Definitions.Communication.Implementation.Messages;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class BulkGpsUIUpdateMessage : BaseUIUpdateMessage
    {
        public DateTime ReceiveTime { get; set; }
        public List<UIGpsPoint> GpsPoints { get; set; }

        public BulkGpsUIUpdateMessage() : base("")
        {
        }

        /// <summary>
        /// Uses the one-argument base constructor with "All"; the point list is stored without
        /// copying.
        /// </summary>
        public BulkGpsUIUpdateMessage(DateTime aReceiveTime, List<UIGpsPoint> aGpsPoints) : base("All")
        {
            ReceiveTime = aReceiveTime;
            GpsPoints = aGpsPoints;
        }

        /// <summary>
        /// The copy shares the same list of points as the original.
        /// </summary>
        public override Interfaces.IUIUpdateMessage Clone()
        {
            return new BulkGpsUIUpdateMessage(ReceiveTime, GpsPoints);
        }

    }

    public class UIGpsPoint
    {
        public string CarID { get; set; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public double Speed { get; set; }
        public string GPSType { get; set; }
        public bool IsSafetyCar { get; set; }

        public eGpsPointValidity Validity { get; set; }
        public Dictionary<string, double?> OtherData { get; set; }

        /// <summary>
        /// The only constructor takes all eight values, so no point can be created without stating
        /// each one; OtherData values are nullable, so an entry can be present with no number.
        /// </summary>
        public UIGpsPoint(string aCarID, double aLatitude, double aLongitude, double aSpeed, string aGPSType, bool aIsSafetyCar,eGpsPointValidity validity, Dictionary<string, double?> aOtherData)
        {
            CarID = aCarID;
            Latitude = aLatitude;
            Longitude = aLongitude;
            Speed = aSpeed;
            GPSType = aGPSType;
            IsSafetyCar = aIsSafetyCar;
            Validity = validity;
            OtherData = aOtherData;
        }
    }
}
