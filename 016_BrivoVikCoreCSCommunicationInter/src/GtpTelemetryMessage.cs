/*
 * Describes one car's telemetry sample as it arrives in JSON, with snake_case names mapped to
 * properties. CarNumber is worked out from CarId rather than read from the JSON.
 */
using System.Text.Json.Serialization;

namespace BrivoVik.Core.CS.CommunicationInterfaces
{
    public class GtpTelemetryMessage
    {
        [JsonPropertyName("car_id")]
        public string CarId { get; set; }

        /// <summary>
        /// Splits CarId on '-' and takes the second piece when there are at least two, so
        /// "team-12-x" gives "12". An id without a dash, such as "12", is returned whole, and a
        /// null CarId gives an empty string.
        /// </summary>
        public string CarNumber { get { var split = CarId?.Split('-'); return split?.Length > 1 ? split[1] : CarId ?? string.Empty; } }
        [JsonPropertyName("brake_percentage_front")]
        public double BrakePercentageFront { get; set; }

        [JsonPropertyName("pit_lane")]
        public bool IsPitLane { get; set; }

        [JsonPropertyName("regen")]
        public double Regen { get; set; }

        [JsonPropertyName("energy_remaining")]
        public double EnergyRemaining { get; set; }

        [JsonPropertyName("speed")]
        public double Speed { get; set; }

        [JsonPropertyName("throttle_percentage")]
        public double ThrottlePercentage { get; set; }

        [JsonPropertyName("is_recharging")]
        public bool IsRecharging { get; set; }

        [JsonPropertyName("gear")]
        public string Gear { get; set; }
        [JsonPropertyName("is_jacked_up")]
        public double IsJackedUp { get; set; }
        [JsonPropertyName("time")]
        public int Time { get; set; }
    }
}
