namespace BeldeVel.Core.NETStandard.Graphing
{
    /// <summary>
    /// What the plot wrapper (RennoFen) keeps on each series' Tag: whether the series counts when
    /// the axes are scaled to the data. A new series counts.
    /// </summary>
    public class HHSeriesTag
    {
        public bool ConsiderForAutoAxisLimits { get; set; } = true;
    }
}
