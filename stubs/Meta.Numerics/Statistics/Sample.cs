// Stand-in for Meta.Numerics.Statistics.Sample (Meta.Numerics library): a set of values with their
// descriptive statistics. The statistics are handed on to MathNet.Numerics. Variance and
// StandardDeviation are those of the values themselves (divided by n), as in Meta.Numerics.
using System.Collections;

namespace Meta.Numerics.Statistics
{
    public class Sample : IEnumerable<double>
    {
        private readonly List<double> myValues = new List<double>();

        public Sample()
        {
        }

        public Sample(IEnumerable<double> values)
        {
            myValues.AddRange(values);
        }

        public int Count => myValues.Count;

        public double this[int index] => myValues[index];

        public void Add(double value) => myValues.Add(value);

        public void Add(IEnumerable<double> values) => myValues.AddRange(values);

        public bool Remove(double value) => myValues.Remove(value);

        public void Clear() => myValues.Clear();

        public double Mean => MathNet.Numerics.Statistics.Statistics.Mean(myValues);

        public double Variance => MathNet.Numerics.Statistics.Statistics.PopulationVariance(myValues);

        public double StandardDeviation => MathNet.Numerics.Statistics.Statistics.PopulationStandardDeviation(myValues);

        public double Minimum => MathNet.Numerics.Statistics.Statistics.Minimum(myValues);

        public double Maximum => MathNet.Numerics.Statistics.Statistics.Maximum(myValues);

        public IEnumerator<double> GetEnumerator() => myValues.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
