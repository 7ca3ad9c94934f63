namespace BrivoVik.Core.Definitions.DataContainers
{
    /// <summary>
    /// Contains the parameter for a specific category for the automatic stop detection
    /// </summary>
    public class ManualPitStopDetectionThresholdItem
    {
        public string CategoryName { get; set; }

        public double GreenThresholdTime { get; set; }

        /// <summary>
        /// when the car is slower than this time, the text shown in the out-stop event is in yellow
        /// </summary>
        public double YellowThresholdTime { get; set; }

        public ManualPitStopDetectionThresholdItem(string aName, double aGreenThresholdTime, double aYellowThresholdTime)
        {
            CategoryName = aName;
            GreenThresholdTime = aGreenThresholdTime;
            YellowThresholdTime = aYellowThresholdTime;
        }

        /// <summary>
        /// Both thresholds start at double.MaxValue, so no finite time is above them until real
        /// values are set.
        /// </summary>
        public ManualPitStopDetectionThresholdItem()
        {
            CategoryName = "";
            GreenThresholdTime = double.MaxValue;
            YellowThresholdTime = double.MaxValue;
        }

        /// <summary>
        /// Strings and doubles are copied field by field, so the copy is independent.
        /// </summary>
        public ManualPitStopDetectionThresholdItem Clone()
        {
            return new ManualPitStopDetectionThresholdItem(this.CategoryName, this.GreenThresholdTime, this.YellowThresholdTime);
        }
    }
}
