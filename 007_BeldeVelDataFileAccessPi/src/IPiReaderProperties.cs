/*
 * Declares one Pi data file layout as a set of get-only values, so code that seeks within a file
 * can be written once and be given a different layout implementation. Members prefixed ADDRESS_
 * are uint, while the OFFSET_ members and MAX_SUBINFO_LENGTH are int. LENGTH_ members are uint for
 * the channel-info and lap-marker records and int for the three comment lengths. With no access
 * modifier the interface is internal, so only this assembly can implement or use it.
 */
namespace BeldeVel.DataFileAccess.Pi {
    /// <summary>
    /// The addresses, offsets and lengths of one Pi data file layout (V10 or V12) that the reader,
    /// the writer and HHPdsFileCreator seek to.
    /// </summary>
    interface IPiReaderProperties {
        int MAX_SUBINFO_LENGTH { get; }
        /// <summary>
        /// Four separate channel-count addresses; each implementation must return a value for every
        /// one of them, as for every other member here.
        /// </summary>
        uint ADDRESS_NUMBER_OF_CHANNELS_1 { get; }
        uint ADDRESS_NUMBER_OF_CHANNELS_1_2 { get; }
        uint ADDRESS_NUMBER_OF_CHANNELS_2 { get; }
        uint ADDRESS_NUMBER_OF_CHANNELS_2_2 { get; }
        uint ADDRESS_NUMBER_OF_LAP_MARKERS { get; }
        uint ADDRESS_NUMBER_OF_LAP_MARKERS_2 { get; }
        uint ADDRESS_CHANNEL_INFO_1 { get; }
        uint ADDRESS_CHANNEL_INFO_2 { get; }
        uint ADDRESS_DEFAULT_START_INFO_2 { get; }
        uint ADDRESS_LAP_MARKERS { get; }
        uint ADDRESS_DEFAULT_BYTES { get; }
        uint ADDRESS_FIRST_LAP { get; }
        uint ADDRESS_LAST_LAP { get; }
        uint ADDRESS_BEST_LAP { get; }
        uint ADDRESS_BEST_LAP_TIME { get; }
        uint ADDRESS_TRACK { get; }
        uint ADDRESS_DRIVER { get; }
        uint ADDRESS_SHORT_COMMENT { get; }
        uint ADDRESS_LONG_COMMENT { get; }
        uint ADDRESS_SESSION_NUMBER { get; }
        uint ADDRESS_OUTING_NUMBER { get; }
        uint ADDRESS_OUTING_TIME { get; }
        uint ADDRESS_OUTING_DATE { get; }
        uint ADDRESS_OUTING_DATE_2 { get; }
        int OFFSET_OUTING_MONTH { get; }
        int OFFSET_OUTING_DAY { get; }
        uint ADDRESS_CAR { get; }
        uint LENGTH_CHANNEL_INFO_1 { get; }
        uint LENGTH_CHANNEL_INFO_2 { get; }
        uint LENGTH_LAP_MARKER { get; }
        /// <summary>
        /// In C#, adding one of these int offsets to a uint address yields a long, so a sum used as
        /// a uint or int position needs an explicit cast.
        /// </summary>
        int OFFSET_CHANNEL_ID_1 { get; }
        int OFFSET_CHANNEL_NAME { get; }
        int OFFSET_CHANNEL_SCALING { get; }
        int OFFSET_DATA_TYPE { get; }
        int OFFSET_DATA_TYPE_2 { get; }
        int OFFSET_CHANNEL_UNIT_TYPE { get; }
        int OFFSET_CHANNEL_UNIT { get; }
        int OFFSET_CHANNEL_ID_2 { get; }
        int OFFSET_CHANNEL_START_TIME { get; }
        int OFFSET_CHANNEL_END_TIME { get; }
        int OFFSET_CHANNEL_FREQUENCY { get; }
        int OFFSET_CHANNEL_DATA_LENGTH { get; }
        int OFFSET_CHANNEL_DATA_LOCATION { get; }
        int OFFSET_TIME_OF_MARKER { get; }
        int OFFSET_LAP_NUMBER { get; }
        int OFFSET_OUTING_NUMBER { get; }
        /// <summary>
        /// Addresses continue after the record offsets; member order has no effect, since
        /// implementations and callers refer to members by name.
        /// </summary>
        uint ADDRESS_NUMBER_OF_CONSTANTS { get; }
        uint ADDRESS_NUMBER_OF_CONSTANTS_2 { get; }
        uint ADDRESS_END_OF_CONSTANTS { get; }
        uint ADDRESS_END_OF_CONSTANTS_2 { get; }
        uint ADDRESS_START_TIME { get; }
        uint ADDRESS_END_OF_VALUES { get; }
        uint ADDRESS_START_OF_VALUES { get; }
        uint ADDRESS_START_OF_VALUES_2 { get; }
        uint ADDRESS_EVENT_PROPERTIES { get; }
        uint ADDRESS_EVENT_PROPERTIES_VALUES { get; }
        uint ADDRESS_NUMBER_OF_EVENT_PROPERTIES { get; }
        uint ADDRESS_NUMBER_OF_EVENT_PROPERTIES_2 { get; }
        uint ADDRESS_UNKNOWN { get; }
        uint ADDRESS_DRIVER_COMMENT { get; }
        int LENGTH_SHORT_COMMENT { get; }
        int LENGTH_LONG_COMMENT { get; }
        int LENGTH_DRIVER_COMMENT { get; }
        int OFFSET_END_OF_CONSTANTS { get; }
        int OFFSET_BETWEEN_VALUES { get; }
        int OFFSET_START_TIME { get; }
    }
}
