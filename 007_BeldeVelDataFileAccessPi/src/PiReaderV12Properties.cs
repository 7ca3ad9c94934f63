namespace BeldeVel.DataFileAccess.Pi {
    /// <summary>
    /// Contains the PI V12 File properties needed to read a PI file.
    /// </summary>
    class PiReaderV12Properties : IPiReaderProperties {
        public int MAX_SUBINFO_LENGTH {
            get { return 32766; }
        }


        #region Addresses

        /// <summary> Address of the number of channels </summary>
        /// The 2nd address is an attempted fix for Mobicon files (needed for version 3.20.01), that
        /// have a different length for the data block containing number of channels (and lap markers),
        /// possibly due to a firmware update on the Mobicon box itself.
        public uint ADDRESS_NUMBER_OF_CHANNELS_1 {
            // Same as ADDRESS_NUMBER_OF_CHANNELS_1_2 here, so both candidates read one field. In
            // V10 they are 16 bytes apart.
            get => 248;
        }
        public uint ADDRESS_NUMBER_OF_CHANNELS_1_2 {
            get => 248;
        }
        public uint ADDRESS_NUMBER_OF_CHANNELS_2 {
            // Most header addresses are the V10 value plus 72: 208 + 72 = 280, 240 + 72 = 312, 184
            // + 72 = 256.
            get => 280;
        }
        public uint ADDRESS_NUMBER_OF_CHANNELS_2_2 {
            get => 296;
        }
        public uint ADDRESS_NUMBER_OF_LAP_MARKERS {
            get => 312;
        } 
        public uint ADDRESS_NUMBER_OF_LAP_MARKERS_2 {
            get => 328;
        }

        /// <summary> Address of the channel info </summary>
        public uint ADDRESS_CHANNEL_INFO_1 {
            // Sits 8 bytes after the channel count at 248, the same spacing V10 uses.
            get => 256;
        }

        public uint ADDRESS_CHANNEL_INFO_2 {
            get => 288;
        }

        /// <summary> Address of the channel info </summary>
        public uint ADDRESS_DEFAULT_START_INFO_2 {
            get => 6381157;
        }

        /// <summary> Address of the lap markers </summary>
        public uint ADDRESS_LAP_MARKERS {
            get => 320;
        }

        /// <summary> Address of the file count </summary>
        public uint ADDRESS_DEFAULT_BYTES {
            get => 392;
        }

        /// <summary> Address of the first lap number </summary>
        public uint ADDRESS_FIRST_LAP {
            // The lap fields are V10's plus 496 (14344 + 496 = 14840). They keep the same order:
            // session, outing, first lap, best lap and best lap time 4 bytes apart, then last lap
            // 8 bytes later.
            get => 14840;
        }

        /// <summary> Address of the last lap number </summary>
        public uint ADDRESS_LAST_LAP {
            get => 14856;
        }

        /// <summary> Address of the best lap number </summary>
        public uint ADDRESS_BEST_LAP {
            get => 14844;
        }

        /// <summary> Address of the best lap time </summary>
        public uint ADDRESS_BEST_LAP_TIME {
            get => 14848;
        }

        /// <summary> Address of the track </summary>
        public uint ADDRESS_TRACK {
            // Track, driver, both comments, driver comment and car all sit 496 bytes later than in
            // V10, for example 4096 + 496 = 4592.
            get => 4592;
        }

        /// <summary> Address of the driver </summary>
        public uint ADDRESS_DRIVER {
            get => 5104;
        }

        /// <summary> Address of the driver comment </summary>
        public uint ADDRESS_DRIVER_COMMENT {
            get => 23656;
        }

        /// <summary> Address of the short comment </summary>
        public uint ADDRESS_SHORT_COMMENT {
            get => 5616;
        }

        /// <summary> Address of the long comment </summary>
        public uint ADDRESS_LONG_COMMENT {
            get => 6640;
        }

        /// <summary> Address of the session number </summary>
        public uint ADDRESS_SESSION_NUMBER {
            get => 14832;
        }

        /// <summary> Address of the outing number </summary>
        public uint ADDRESS_OUTING_NUMBER {
            get => 14836;
        }

        /// <summary> Address of the outing time </summary>
        public uint ADDRESS_OUTING_TIME {
            get => 14864;
        }

        /// <summary> Address of the outing date (primary) </summary>
        public uint ADDRESS_OUTING_DATE {
            // Date addresses and the month and day offsets are unchanged from V10, so month is at
            // 26 and day at 30.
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
            get => 23140;
        }
        #endregion Addresses

        #region Offsets and Lengths
        /// <summary> The length of each channel info structure </summary>
        public uint LENGTH_CHANNEL_INFO_1 {
            // The record is shorter than V10's 552 and its fields moved: name at 8, unit type 136,
            // unit 140, data type 208, scaling 232, all within 304. Channel index 2 starts at 2 ×
            // 304 = 608.
            get => 304;
        }
        /// <summary>
        /// Same length as V10, and its field offsets from 8 to 56 are unchanged too.
        /// </summary>
        public uint LENGTH_CHANNEL_INFO_2 {
            get => 64;
        }


        /// <summary> The length of each lap marker </summary>
        public uint LENGTH_LAP_MARKER {
            // Lap marker layout is identical to V10.
            get => 40;
        }

        public int OFFSET_CHANNEL_ID_1 {
            get => 0;
        }

        public int OFFSET_CHANNEL_NAME {
            get => 8;
        }

        public int OFFSET_CHANNEL_SCALING {
            get => 232;
        }

        public int OFFSET_DATA_TYPE {
            get => 208;
        }
        public int OFFSET_DATA_TYPE_2 {
            get => 72;
        }
        
        public int OFFSET_CHANNEL_UNIT_TYPE {
            get => 136;
        }

        public int OFFSET_CHANNEL_UNIT {
            get => 140;
        }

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
            // 376 and 392 are V10's 304 and 320 plus 72. 392 also equals ADDRESS_DEFAULT_BYTES.
            get => 376;
        }

        public uint ADDRESS_NUMBER_OF_CONSTANTS_2 {
            get => 392;
        }

        public uint ADDRESS_END_OF_CONSTANTS {
            // This is V10's 88 + 72 = 160, but the _2 address moves by 64 (64 to 128).
            get => 160;
        }
        public uint ADDRESS_END_OF_CONSTANTS_2 {
            get => 128;
        }

        public uint ADDRESS_START_TIME {
            // Shares 224 with ADDRESS_EVENT_PROPERTIES_VALUES, as the pair shares 152 in V10.
            get => 224;
        }

        public uint ADDRESS_END_OF_VALUES {
            get => 416;
        }

        public uint ADDRESS_START_OF_VALUES {
            get => 352;
        }
        public uint ADDRESS_START_OF_VALUES_2 {
            get => 384;
        }

        public uint ADDRESS_EVENT_PROPERTIES {
            get => 192;
        }

        public uint ADDRESS_EVENT_PROPERTIES_VALUES {
            get => 224;
        }

        public uint ADDRESS_NUMBER_OF_EVENT_PROPERTIES {
            // 184 and 200 are V10's 112 and 128 plus 72.
            get => 184;
        }
        
        public uint ADDRESS_NUMBER_OF_EVENT_PROPERTIES_2 {
            get => 200;
        }

        public uint ADDRESS_UNKNOWN {
            // Same 448 as V10, not shifted.
            get => 448;
        }

        /// <summary>
        /// Comment lengths match V10; only the start addresses moved.
        /// </summary>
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

        public int OFFSET_BETWEEN_VALUES {
            get => 16;
        }

        public int OFFSET_START_TIME {
            get => 16;
        }
        #endregion Values
    }
}
