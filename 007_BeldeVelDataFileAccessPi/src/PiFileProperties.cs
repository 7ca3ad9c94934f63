/*
 * Holds header metadata for one data file as settable properties behind the IFileProperties
 * interface, and exposes EventName, SessionName and RunNumber as read-only views computed from
 * other properties.
 */
namespace BeldeVel.DataFileAccess.Pi {

    using BeldeVel.DataFileAccess.Core.Interfaces;

    public class PiFileProperties : IFileProperties {

        /// <summary>
        /// Sets nothing, so strings start null, numeric properties start at zero and OutingTime
        /// starts at DateTime's default value.
        /// </summary>
        public PiFileProperties () {
        }

        public string DriverName { get; set; }

        public string VenueName { get; set; }

        public string LongComment { get; set; }

        public string ShortComment { get; set; }

        public string DriverComment { get; set; }

        public string CarId { get; set; }

        public System.DateTime OutingTime { get; set; }

        public uint NumberOfChannels1 { get; set; }

        public uint NumberOfChannels2 { get; set; }

        public uint ChannelInfoStartAddress1 { get; set; }

        public uint ChannelInfoStartAddress2 { get; set; }

        public long ChannelInfoEndAddress2 { get; set; }

        public uint MinDataLocationAddress { get; set; }

        public long MaxDataLocationAddress { get; set; }

        public uint LapMarkerStartAddress { get; set; }

        public long LapMarkerEndAddress { get; set; }

        public uint NumberOfLapMarkers { get; set; }

        public int SessionNumber { get; set; }

        public int OutingNumber { get; set; }

        public int StartLapNumber { get; set; }

        public int LastLapNumber { get; set; }

        public int BestLapNumber { get; set; }

        public double BestLapTime { get; set; }

        public ulong LapsOffset { get; set; }


        /// <summary>
        /// Has no storage of its own and reads VenueName on each access, so it is null until
        /// VenueName is set.
        /// </summary>
        public string EventName { get { return VenueName; } }

        /// <summary>
        /// Formats SessionNumber with the current culture on each access, so a SessionNumber of 3
        /// gives "3", and an unset value gives "0" rather than null.
        /// </summary>
        public string SessionName { get { return SessionNumber.ToString (); } }

        /// <summary>
        /// Returns OutingNumber, so setting OutingNumber also changes RunNumber.
        /// </summary>
        public int RunNumber { get { return OutingNumber; } }
    }
}
