// Stand-in for Meta.Numerics.Statistics.Histogram (Meta.Numerics library): counts of values in bins
// bounded by ascending borders; a bin holds its left border and not its right one. Values below the
// first border or from the last border on are counted as underflow and overflow.
namespace Meta.Numerics.Statistics
{
    public class Histogram
    {
        private readonly double[] myBorders;
        private readonly List<HistogramBin> myBins = new List<HistogramBin>();

        public Histogram(IList<double> binBorders)
        {
            myBorders = binBorders.ToArray();
            for (int i = 0; i < myBorders.Length - 1; i++)
            {
                myBins.Add(new HistogramBin(Interval.FromEndpoints(myBorders[i], myBorders[i + 1])));
            }
        }

        public IList<HistogramBin> Bins => myBins;

        public int Underflow { get; private set; }

        public int Overflow { get; private set; }

        public int TotalCounts => Underflow + Overflow + myBins.Sum(b => b.Counts);

        public void Add(double value)
        {
            if (myBorders.Length == 0 || value < myBorders[0])
            {
                Underflow++;
                return;
            }
            for (int i = 0; i < myBins.Count; i++)
            {
                if (value < myBorders[i + 1])
                {
                    myBins[i].Counts++;
                    return;
                }
            }
            Overflow++;
        }
    }
}
