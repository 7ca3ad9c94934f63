using System.IO;

namespace BeldeVel.DataFileAccess.Pi {
    /// <summary>
    /// Contains the PI V10 6 File properties needed to read a PI file.
    /// </summary>
    class PiReaderV10Properties : IPiReaderProperties {
        /// <summary>
        /// V12 uses the same 32766 limit.
        /// </summary>
        public int MAX_SUBINFO_LENGTH {
            get { return 32766; }
        }

        #region Constants Addresses
        /// <summary> Address of the number of channels </summary>
        public uint ADDRESS_NUMBER_OF_CHANNELS_1 {
            // Each count is followed 8 bytes later by the address of its block: channels 176 then
            // 184, second channels 208 then 216, lap markers 240 then 248.
            get => 176;
        }
        /// <summary>
        /// The _2 variants sit 16 bytes after their primary field: 176 + 16 = 192, 208 + 16 = 224,
        /// 240 + 16 = 256.
        /// </summary>
        public uint ADDRESS_NUMBER_OF_CHANNELS_1_2 {
            get => 192;
        }
        public uint ADDRESS_NUMBER_OF_CHANNELS_2 {
            get => 208;
        }
        public uint ADDRESS_NUMBER_OF_CHANNELS_2_2 {
            get => 224;
        }
        public uint ADDRESS_NUMBER_OF_LAP_MARKERS {
            get => 240;
        }
        public uint ADDRESS_NUMBER_OF_LAP_MARKERS_2 {
            get => 256;
        }

        /// <summary> Address of the channel info </summary>
        public uint ADDRESS_CHANNEL_INFO_1 {
            get => 184;
        }

        public uint ADDRESS_CHANNEL_INFO_2 {
            get => 216;
        }

        /// <summary> Address of the channel info </summary>
        public uint ADDRESS_DEFAULT_START_INFO_2 {
            // Same value in V12, unlike the header addresses around it, which move between
            // versions.
            get => 6381157;
        }

        /// <summary> Address of the lap markers </summary>
        public uint ADDRESS_LAP_MARKERS {
            get => 248;
        }

        /// <summary> Address of the file count </summary>
        public uint ADDRESS_DEFAULT_BYTES {
            // Also 392 in V12.
            get => 392;
        }

        /// <summary> Address of the first lap number </summary>
        public uint ADDRESS_FIRST_LAP {
            // The lap fields go up in 4-byte steps from 14336: session 14336, outing 14340, first
            // lap 14344, best lap 14348, best lap time 14352. Last lap comes 8 bytes later at
            // 14360, and outing time at 14368.
            get => 14344;
        }

        /// <summary> Address of the last lap number </summary>
        public uint ADDRESS_LAST_LAP {
            get => 14360;
        }

        /// <summary> Address of the best lap number </summary>
        public uint ADDRESS_BEST_LAP {
            get => 14348;
        }

        /// <summary> Address of the best lap time </summary>
        public uint ADDRESS_BEST_LAP_TIME {
            get => 14352;
        }

        /// <summary> Address of the track </summary>
        public uint ADDRESS_TRACK {
            // Track, driver and short comment start 512 bytes apart (4096, 4608, 5120). The long
            // comment starts 1024 bytes after the short one, and LENGTH_SHORT_COMMENT reads the
            // first 512 of those.
            get => 4096;
        }

        /// <summary> Address of the driver </summary>
        public uint ADDRESS_DRIVER {
            get => 4608;
        }

        /// <summary> Address of the short comment </summary>
        public uint ADDRESS_SHORT_COMMENT {
            get => 5120;
        }

        /// <summary> Address of the long comment </summary>
        public uint ADDRESS_LONG_COMMENT {
            get => 6144;
        }

        /// <summary> Address of the session number </summary>
        public uint ADDRESS_SESSION_NUMBER {
            get => 14336;
        }

        /// <summary> Address of the outing number </summary>
        public uint ADDRESS_OUTING_NUMBER {
            get => 14340;
        }

        /// <summary> Address of the outing time </summary>
        public uint ADDRESS_OUTING_TIME {
            get => 14368;
        }

        /// <summary> Address of the outing date (primary) </summary>
        public uint ADDRESS_OUTING_DATE {
            // Month at +2 and day at +6 give 26 and 30 here, and 42 and 46 from
            // ADDRESS_OUTING_DATE_2.
            get => 24;
        }

        /// <summary> Address of the outing date (secondary) </summary>
        public uint ADDRESS_OUTING_DATE_2 {
            get => 40;
        }

        /// <summary> Offset (from the address of the outing date) of the month portion of the date </summary>
        public int OFFSET_OUTING_MONTH {
            get => 2;
        }

        /// <summary> Offset (from the address of the outing date) of the day portion of the date </summary>
        public int OFFSET_OUTING_DAY {
            get => 6;
        }

        /// <summary> Address of the car </summary>
        public uint ADDRESS_CAR {
            get => 22644;
        }
        #endregion Constants Addresses

        #region Offsets and Lengths
        /// <summary> The length of each channel info structure </summary>
        public uint LENGTH_CHANNEL_INFO_1 {
            // With 552 bytes per record, channel index 2 starts 2 × 552 = 1104 bytes into the
            // block, and its name at 1104 + 96 = 1200.
            get => 552;
        }
        public uint LENGTH_CHANNEL_INFO_2 {
            get => 64;
        }

        /// <summary> The length of each lap marker </summary>
        public uint LENGTH_LAP_MARKER {
            // The marker time is at 8. Lap number (32) and outing number (36) take the last 8
            // bytes of the 40-byte marker.
            get => 40;
        }

        /// <summary>
        /// These offsets count from the start of one record, not from the start of the file.
        /// </summary>
        public int OFFSET_CHANNEL_ID_1 {
            get => 0;
        }

        public int OFFSET_CHANNEL_NAME {
            get => 96;
        }

        public int OFFSET_CHANNEL_SCALING {
            get => 224;
        }

        public int OFFSET_DATA_TYPE {
            get => 260;
        }
        public int OFFSET_DATA_TYPE_2 {
            get => 72;
        }

        public int OFFSET_CHANNEL_UNIT_TYPE {
            get => 268;
        }

        public int OFFSET_CHANNEL_UNIT {
            get => 272;
        }

        /// <summary>
        /// Offsets 8 to 56 fit inside the 64-byte LENGTH_CHANNEL_INFO_2 record. Frequency (24) and
        /// data length (28) sit between start time (16) and end time (40).
        /// </summary>
        public int OFFSET_CHANNEL_ID_2 {
            get => 8;
        }

        public int OFFSET_CHANNEL_START_TIME {
            get => 16;
        }

        public int OFFSET_CHANNEL_END_TIME {
            get => 40;
        }

        public int OFFSET_CHANNEL_FREQUENCY {
            get => 24;
        }

        public int OFFSET_CHANNEL_DATA_LENGTH {
            get => 28;
        }

        public int OFFSET_CHANNEL_DATA_LOCATION {
            get => 56;
        }

        public int OFFSET_TIME_OF_MARKER {
            get => 8;
        }

        public int OFFSET_LAP_NUMBER {
            get => 32;
        }

        public int OFFSET_OUTING_NUMBER {
            get => 36;
        }
        #endregion Offsets and Lengths

        #region Values
        public uint ADDRESS_NUMBER_OF_CONSTANTS {
            get => 304;
        }

        public uint ADDRESS_NUMBER_OF_CONSTANTS_2 {
            get => 320;
        }

        public uint ADDRESS_END_OF_CONSTANTS {
            get => 88;
        }
        public uint ADDRESS_END_OF_CONSTANTS_2 {
            get => 64;
        }

        public uint ADDRESS_START_TIME {
            // Shares 152 with ADDRESS_EVENT_PROPERTIES_VALUES. V12 also keeps these two equal, at
            // 224.
            get => 152;
        }

        public uint ADDRESS_END_OF_VALUES {
            get => 344;
        }

        public uint ADDRESS_START_OF_VALUES {
            get => 280;
        }
        public uint ADDRESS_START_OF_VALUES_2 {
            get => 312;
        }

        public uint ADDRESS_EVENT_PROPERTIES {
            get => 120;
        }

        public uint ADDRESS_EVENT_PROPERTIES_VALUES {
            get => 152;
        }

        public uint ADDRESS_NUMBER_OF_EVENT_PROPERTIES {
            get => 112;
        }

        public uint ADDRESS_NUMBER_OF_EVENT_PROPERTIES_2 {
            get => 128;
        }


        /// <summary>
        /// 448 in both versions.
        /// </summary>
        public uint ADDRESS_UNKNOWN {
            get => 448;
        }

        /// <summary>
        /// Read with LENGTH_DRIVER_COMMENT, this spans 23160 to 27256.
        /// </summary>
        public uint ADDRESS_DRIVER_COMMENT {
            get => 23160;
        }

        public int LENGTH_SHORT_COMMENT {
            get => 512;
        }

        public int LENGTH_LONG_COMMENT {
            get => 4096;
        }

        public int LENGTH_DRIVER_COMMENT {
            get => 4096;
        }

        public int OFFSET_END_OF_CONSTANTS {
            get => 4;
        }

        /// <summary>
        /// With a 16-byte step, value index 3 lies 3 × 16 = 48 bytes past the first.
        /// </summary>
        public int OFFSET_BETWEEN_VALUES {
            get => 16;
        }

        public int OFFSET_START_TIME {
            get => 16;
        }
        #endregion Values
    }
}
