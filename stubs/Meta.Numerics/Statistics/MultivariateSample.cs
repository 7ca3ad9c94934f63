// Stand-in for Meta.Numerics.Statistics.MultivariateSample (Meta.Numerics library): rows of values in
// named columns. Rows are kept as the arrays they were added as. The least-squares fit of
// LinearRegression is handed on to MathNet.Numerics.
using System.Collections;
using MathNet.Numerics.LinearRegression;

namespace Meta.Numerics.Statistics
{
    public class MultivariateSample : IEnumerable<double[]>
    {
        private readonly List<double[]> myRows = new List<double[]>();
        private readonly string[] myColumnNames;

        public MultivariateSample(int dimension)
        {
            myColumnNames = new string[dimension];
        }

        public MultivariateSample(params string[] columnNames)
        {
            myColumnNames = columnNames;
        }

        public int Dimension => myColumnNames.Length;

        public int Count => myRows.Count;

        public double[] this[int index] => myRows[index];

        public void Add(params double[] values)
        {
            if (values.Length != Dimension)
            {
                throw new ArgumentException("The number of values does not match the dimension of the sample.", nameof(values));
            }
            myRows.Add(values);
        }

        public void Clear() => myRows.Clear();

        public Sample Column(int index) => new Sample(myRows.Select(r => r[index]));

        /// <summary>The value of the given column in row <paramref name="row"/> + <paramref name="offset"/>.</summary>
        public object Columns(int column, int row, int offset) => myRows[row + offset][column];

        /// <summary>
        /// Least-squares fit of column <paramref name="outputIndex"/> against all other columns and a constant.
        /// Parameter j is the coefficient of column j; the constant stands at <paramref name="outputIndex"/>.
        /// </summary>
        public MultiLinearRegressionResult LinearRegression(int outputIndex)
        {
            if (outputIndex < 0 || outputIndex >= Dimension)
            {
                throw new ArgumentOutOfRangeException(nameof(outputIndex));
            }
            if (Count <= Dimension)
            {
                throw new InsufficientDataException();
            }

            var inputs = myRows.Select(r => r.Where((v, i) => i != outputIndex).ToArray()).ToArray();
            var outputs = myRows.Select(r => r[outputIndex]).ToArray();
            // MathNet gives the intercept first, then one coefficient per input column in order.
            double[] fit = MultipleRegression.QR(inputs, outputs, true);

            var parameters = new List<Parameter>();
            int input = 1;
            for (int column = 0; column < Dimension; column++)
            {
                if (column == outputIndex)
                {
                    parameters.Add(new Parameter("Intercept", new UncertainValue(fit[0], double.NaN)));
                }
                else
                {
                    parameters.Add(new Parameter(myColumnNames[column], new UncertainValue(fit[input], double.NaN)));
                    input++;
                }
            }
            return new MultiLinearRegressionResult(parameters);
        }

        public IEnumerator<double[]> GetEnumerator() => myRows.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
