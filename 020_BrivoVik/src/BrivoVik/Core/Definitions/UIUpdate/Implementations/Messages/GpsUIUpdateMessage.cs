/*
 * Carries one GPS fix for a car: position, speed, time received, validity, safety-car flag and
 * extra named readings. Unlike most of these messages, it is built with only an item ID and no
 * target control.
 */
using BrivoVik.Core.Definitions.UIUpdate;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using System;
using System.Collections.Generic;
using System.Reflection.Emit;
using System.Text.Json.Serialization;
using BrivoVik.Core.Definitions.Communication.Implementation.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class GpsUIUpdateMessage:BaseUIUpdateMessage
    {
        public DateTime ReceiveTime { get; set; }

        public double Speed { get; set; }
        [Newtonsoft.Json.JsonProperty(PropertyName = "lat")]
        public double Latitude { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "long")]
        public double Longitude { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "type")]
        public string GPSType { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "sc")]
        public bool IsSafetyCar { get; set; }

        public eGpsPointValidity Validity { get; set; }

        /// <summary>
        /// Keyed readings whose values may be null, serialised as "od".
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "od")]
        public Dictionary<string, double?> OtherData { get; set; }

        public GpsUIUpdateMessage():base("")
        {}

        /// <summary>
        /// Uses the base constructor that takes only the car ID, so no target control or sender is
        /// set here.
        /// </summary>
        public GpsUIUpdateMessage(string aCarID, double aLatitude, double aLongitude, string aGPSType, bool anIsSafetyCar, DateTime receiveTime, double speed, eGpsPointValidity validity, Dictionary<string, double?> otherData) : base(aCarID)
        {
            Latitude = aLatitude;
            Longitude = aLongitude;
            GPSType = aGPSType;
            IsSafetyCar = anIsSafetyCar;
            ReceiveTime = receiveTime;
            Speed = speed;
            this.Validity = validity;
            OtherData = otherData;
        }

        public override IUIUpdateMessage Clone()
        {
            // Copies the values but passes the same OtherData dictionary, so the copy and the
            // original share it.
            return new GpsUIUpdateMessage(ItemID, Latitude, Longitude, GPSType, IsSafetyCar, ReceiveTime, this.Speed, Validity, OtherData);
        }
    }
}
