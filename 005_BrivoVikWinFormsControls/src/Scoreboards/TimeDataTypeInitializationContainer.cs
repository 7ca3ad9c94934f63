using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    /// <summary>
    /// A container class for intialization related to a new time data type.
    /// This is in a seperate container class because it is used to initisalize
    /// time data types but can also be stores as properties 'InitializationContainer'
    /// </summary>
    public class TimeDataTypeInitializationContainer
    {
        /// <summary>
        /// These are the defaults used when a property is not set. RefDisplayMode, IsBestable and
        /// IsHighlightChange have no initializer, so they start at the enum's default and false.
        /// </summary>
        public bool IsInteger { get; set; } = false;
        public bool IsDeltaAble { get; set; } = false;
        public bool IsCategorySpecific { get; set; } = false;

        public RefDisplayMode RefDisplayMode { get; set; }
        public bool IsCustomZeroValue { get; set; } = false;
        public bool IsBestable { get; set; }
        public bool IsHighlightChange { get; set; }
        public bool IsCustomBackgroundColour { get; set; } = false;
        public bool IsAllowedMinutes { get; set; } = true;
        public bool IsAllowedSpeed { get; set; } = false;
        public bool IsTimeOfDay { get; set; } = false;
        /// <summary>
        /// Indiciates that a custom time value for truncating the string representation of the time should be used.
        /// </summary>
        public bool IsTruncated { get; set; } = true;

        public bool InvertHeatMap { get; set; } = false;
        /// <summary>
        /// Three decimals, the same format SectorCorrelationItem starts from.
        /// </summary>
        public string DoubleFormatString { get; set; } = "0.000";

        public int HighlightDuration { get; set; } = 10;

        public bool AlwaysShowHours { get; set; } = true;
    }
}
