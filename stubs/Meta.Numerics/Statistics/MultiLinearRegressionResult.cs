// Stand-in for Meta.Numerics.Statistics.MultiLinearRegressionResult (Meta.Numerics library): the result of
// MultivariateSample.LinearRegression. Parameters hold one coefficient per input column, in column order,
// with the intercept at the index of the output column.
namespace Meta.Numerics.Statistics
{
    public class MultiLinearRegressionResult : FitResult
    {
        public MultiLinearRegressionResult(IList<Parameter> parameters) : base(parameters)
        {
        }
    }
}
