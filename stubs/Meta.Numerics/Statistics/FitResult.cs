// Stand-in for Meta.Numerics.Statistics.FitResult (Meta.Numerics library): the result of fitting a model
// to a sample.
namespace Meta.Numerics.Statistics
{
    public class FitResult
    {
        public FitResult(IList<Parameter> parameters)
        {
            Parameters = new ParameterCollection(parameters);
        }

        public ParameterCollection Parameters { get; }
    }
}
