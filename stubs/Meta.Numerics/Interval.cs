// Stand-in for Meta.Numerics.Interval (Meta.Numerics library): a range of the real line.
namespace Meta.Numerics
{
    public struct Interval
    {
        private Interval(double leftEndpoint, double rightEndpoint)
        {
            LeftEndpoint = leftEndpoint;
            RightEndpoint = rightEndpoint;
        }

        public static Interval FromEndpoints(double leftEndpoint, double rightEndpoint) => new Interval(leftEndpoint, rightEndpoint);

        public double LeftEndpoint { get; }

        public double RightEndpoint { get; }

        public double Midpoint => (LeftEndpoint + RightEndpoint) / 2.0;
    }
}
