/*
 * Describes one quantity a scatter plot can use: an id, a display name, whether its values come
 * from laps or stints, and flags for raising-average use, descending order, time formatting and
 * track-status mode. Every value is fixed by the constructor, so an instance never changes.
 */
namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot
{
    public class ScatterPlotDataType
    {
        public ScatterPlotDataType(string id, string name, eScatterPlotDataSource scatterPlotDataSource, bool allowedOnYAxisForRaisingAverage = false, bool descendingRA = false, bool isFormattedAsTime = false, eTrackStatusMode trackStatusMode = eTrackStatusMode.None)
        {
            Id = id;
            Name = name;
            ScatterPlotDataSource = scatterPlotDataSource;
            AllowedOnYAxisForRaisingAverage = allowedOnYAxisForRaisingAverage;
            IsDescendingRA = descendingRA;
            IsFormattedAsTime = isFormattedAsTime;
            TrackStatusMode = trackStatusMode;
        }

        public string Id { get; }

        public string Name { get; }

        public eScatterPlotDataSource ScatterPlotDataSource { get; }

        public bool AllowedOnYAxisForRaisingAverage { get; }

        public bool IsDescendingRA { get; }

        public bool IsFormattedAsTime { get; }

        public eTrackStatusMode TrackStatusMode { get; }

        /// <summary>
        /// True for both the Lap and LapTag sources, so lap-tag quantities count as lap quantities;
        /// IsStint matches only Stint.
        /// </summary>
        public bool IsLap() => ScatterPlotDataSource == eScatterPlotDataSource.Lap || ScatterPlotDataSource == eScatterPlotDataSource.LapTag;

        public bool IsStint() => ScatterPlotDataSource == eScatterPlotDataSource.Stint;
    }
}
