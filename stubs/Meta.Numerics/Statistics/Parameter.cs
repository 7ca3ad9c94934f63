// Stand-in for Meta.Numerics.Statistics.Parameter (Meta.Numerics library): one fitted parameter of a fit.
namespace Meta.Numerics.Statistics
{
    public class Parameter
    {
        public Parameter(string name, UncertainValue estimate)
        {
            Name = name;
            Estimate = estimate;
        }

        public string Name { get; }

        public UncertainValue Estimate { get; }
    }
}
