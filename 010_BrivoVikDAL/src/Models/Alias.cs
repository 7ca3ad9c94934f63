using static BeldeVel.ReportGeneration.Globals;

namespace BrivoVik.DAL.Models
{
    /// <summary>
    /// One alias definition sent in ReportAliasModel.Aliases. The values array is jagged, so each
    /// inner array can hold a different number of names.
    /// </summary>
    public class Alias
    {
        public string key { get; set; }

        /// <summary>
        /// Values is an array of arrays
        /// Each element of the first array is the controlling alias for the key which can equate to multiple line within the report
        /// Essentially, each of the first array elements is an alias for one line within the report
        /// e.g
        ///     If there are 2 manufacturers Ford and Holden, there will be 2 arrays in 'values'
        ///
        ///      Ferrari
        ///      Porche
        ///      Ferrari+Porche
        ///
        ///          So there are 2 first level Arrays (each a controlling alias)
        ///                1) [Ferrari, Porche]
        ///                2) [Ferrari+Porche]
        ///          There are also 2 second level arrays (the content) (which are aliases)
        /// </summary>
        public string[][] values { get; set; }

        /// <summary>
        /// Sets the report item level at which this key and its aliases apply.
        /// </summary>
        public eItemLevel level { get; set; }

    }
}
