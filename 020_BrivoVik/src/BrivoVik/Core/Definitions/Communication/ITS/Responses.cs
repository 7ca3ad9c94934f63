/*
 * Session summaries and track layout as received from ITS. SessionData holds one session's timing
 * and flag state. SessionDataWithConfig and SessionConfigResponse both attach the same
 * SessionConfig shape, which lists sectors, pit segments bounded by start and end loops, and named
 * categories with fg and bg strings.
 */
namespace BrivoVik.Core.Definitions.Communication.ITS
{
    public class SessionData
    {
        public string session_id { get; set; }
        public string full_id { get; set; }
        public string folder_name { get; set; }
        public string race_name { get; set; }
        /// <summary>
        /// All counters here are double, unlike the int fields of RaceInfoObject, so fractional
        /// JSON numbers deserialize without error.
        /// </summary>
        public double elapsed_time { get; set; }
        public double elapsed_lap { get; set; }
        public double remaining_time { get; set; }
        public double remaining_lap { get; set; }
        public string race_flag { get; set; }
        public double last_update { get; set; }
        public double start_epoch { get; set; }
        public double race_type { get; set; }
    }

    public class SessionDataWithConfig : SessionData
    {
        public SessionConfig cfg { get; set; }
    }

    public class TrackInterDefinition
    {
        public string? name { get; set; }
        public double startLoop { get; set; }
        public double endLoop { get; set; }
        public double distance { get; set; }
    }

    /// <summary>
    /// A sector reuses the loop-pair and distance layout of an inter and adds a numeric type.
    /// SessionConfig.inters is typed to this subclass, so its entries carry type as well.
    /// </summary>
    public class TrackSectorDefinition : TrackInterDefinition
    {
        public double type { get; set; }
    }

    public class SessionCategory
    {
        public string name { get; set; }
        public string fg { get; set; }
        public string bg { get; set; }

    }

    public class SessionConfigResponse
    {
        public SessionConfig cfg { get; set; }
    }

    public class SessionConfig
    {
        public TrackSectorDefinition[] inters { get; set; }
        public TrackInterDefinition pitLane { get; set; }
        public TrackInterDefinition pitOut { get; set; }
        public TrackInterDefinition pitIn { get; set; }
        public SessionCategory[] categories { get; set; }
    }

}
