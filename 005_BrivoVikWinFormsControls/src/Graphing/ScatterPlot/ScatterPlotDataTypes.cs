/*
 * Holds the fixed set of shared ScatterPlotDataType instances offered by the scatter plot, one
 * static readonly field per quantity. Each is built once and has only get-only properties, so
 * callers can share the instances and compare them by reference.
 */
namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot
{
    public static class ScatterPlotDataTypes
    {
        /// <summary>
        /// This is the only entry built with allowedOnYAxisForRaisingAverage set to true. It is
        /// also formatted as time, and no entry here sets the descending flag.
        /// </summary>
        public static readonly ScatterPlotDataType LapTime = new("Lap Time", "Lap Time", eScatterPlotDataSource.Lap, true, false, true, eTrackStatusMode.None);
        /// <summary>
        /// LapNumber and ElapsedTime are the only entries with a track status mode other than None,
        /// one keyed by lap number and one by elapsed time.
        /// </summary>
        public static readonly ScatterPlotDataType LapNumber = new("Lap Number", "Lap Number", eScatterPlotDataSource.Lap, false, false, false, eTrackStatusMode.ByLapNumber);
        public static readonly ScatterPlotDataType ElapsedTime = new("Elapsed Time", "Elapsed Time", eScatterPlotDataSource.Lap, false, false, true, eTrackStatusMode.ByElapsedTime);
        public static readonly ScatterPlotDataType NumberOfCarsPassed = new("Number Of Cars Passed", "Number Of Cars Passed", eScatterPlotDataSource.Lap, false, false, false, eTrackStatusMode.None);
        public static readonly ScatterPlotDataType NumberOfCarsPassedBy = new("Number Of Cars Passed By", "Number Of Cars Passed By", eScatterPlotDataSource.Lap, false, false, false, eTrackStatusMode.None);
        public static readonly ScatterPlotDataType GappToClassLeader = new("Gap To Class Leader", "Gap To Class Leader", eScatterPlotDataSource.Lap, false, false, true, eTrackStatusMode.None);
        public static readonly ScatterPlotDataType GapToLeader = new("Gap To Leader", "Gap To Leader", eScatterPlotDataSource.Lap, false, false, true, eTrackStatusMode.None);
        public static readonly ScatterPlotDataType Position = new("Position", "Position", eScatterPlotDataSource.Lap, false, false, false, eTrackStatusMode.None);
        public static readonly ScatterPlotDataType ClassPosition = new("Class Position", "Class Position", eScatterPlotDataSource.Lap, false, false, false, eTrackStatusMode.None);
        /// <summary>
        /// From here on every entry reads from the Stint source, so IsStint is true and IsLap false
        /// for these five. The nine entries above all use Lap, and none uses LapTag.
        /// </summary>
        public static readonly ScatterPlotDataType StintNumber = new("Stint Number", "Stint Number", eScatterPlotDataSource.Stint, false, false, false, eTrackStatusMode.None);
        public static readonly ScatterPlotDataType NumberOfLapsInStint = new("Number Of Laps In Stint", "Number Of Laps In Stint", eScatterPlotDataSource.Stint, false, false, false, eTrackStatusMode.None);
        public static readonly ScatterPlotDataType LapTimeDegradation = new("Laptime Degradation", "Laptime Degradation", eScatterPlotDataSource.Stint, false, false, true, eTrackStatusMode.None);
        public static readonly ScatterPlotDataType SanitizedAverageLapTime = new("Sanitized Average Laptime", "Sanitized Average Laptime", eScatterPlotDataSource.Stint, false, false, true, eTrackStatusMode.None);
        public static readonly ScatterPlotDataType AverageLapTime = new("Average Laptime", "Average Laptime", eScatterPlotDataSource.Stint, false, false, true, eTrackStatusMode.None);
    }
}
