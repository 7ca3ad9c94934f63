// Stand-in for Meta.Numerics.UncertainValue (Meta.Numerics library): a best estimate with its uncertainty.
namespace Meta.Numerics
{
    public struct UncertainValue
    {
        public UncertainValue(double value, double uncertainty)
        {
            Value = value;
            Uncertainty = uncertainty;
        }

        public double Value { get; }

        public double Uncertainty { get; }
    }
}
