// Stand-in for Meta.Numerics.Statistics.Distributions.NormalDistribution (Meta.Numerics library). The
// density and the fit are handed on to MathNet.Numerics.
using MathNet.Numerics.Distributions;

namespace Meta.Numerics.Statistics.Distributions
{
    public class NormalDistribution
    {
        private readonly Normal myNormal;

        public NormalDistribution(double mu, double sigma)
        {
            myNormal = new Normal(mu, sigma);
        }

        public double Mean => myNormal.Mean;

        public double StandardDeviation => myNormal.StdDev;

        public double ProbabilityDensity(double x) => myNormal.Density(x);

        /// <summary>Fits mean (parameter 0) and standard deviation (parameter 1) to the sample.</summary>
        public static FitResult FitToSample(Sample sample)
        {
            if (sample.Count < 3)
            {
                throw new InsufficientDataException();
            }
            Normal fit = Normal.Estimate(sample);
            return new FitResult(new List<Parameter>
            {
                new Parameter("Mu", new UncertainValue(fit.Mean, fit.StdDev / Math.Sqrt(sample.Count))),
                new Parameter("Sigma", new UncertainValue(fit.StdDev, fit.StdDev / Math.Sqrt(2.0 * sample.Count)))
            });
        }
    }
}
