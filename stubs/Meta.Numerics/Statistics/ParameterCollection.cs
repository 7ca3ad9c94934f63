// Stand-in for Meta.Numerics.Statistics.ParameterCollection (Meta.Numerics library): the fitted parameters
// of a fit, in the order the fit defines.
using System.Collections.ObjectModel;

namespace Meta.Numerics.Statistics
{
    public class ParameterCollection : ReadOnlyCollection<Parameter>
    {
        public ParameterCollection(IList<Parameter> parameters) : base(parameters)
        {
        }
    }
}
