// Stand-in for Meta.Numerics.Statistics.HistogramBin (Meta.Numerics library): one bin of a Histogram.
namespace Meta.Numerics.Statistics
{
    public class HistogramBin
    {
        internal HistogramBin(Interval range)
        {
            Range = range;
        }

        public Interval Range { get; }

        public int Counts { get; internal set; }
    }
}
