// Stand-in for Meta.Numerics.Statistics.InsufficientDataException (Meta.Numerics library): thrown when a
// sample holds too few values for the asked computation.
namespace Meta.Numerics.Statistics
{
    public class InsufficientDataException : InvalidOperationException
    {
        public InsufficientDataException() : base("There are too few data points for the requested computation.")
        {
        }
    }
}
