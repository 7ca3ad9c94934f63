using System.Collections.Generic;

namespace BrivoVik.DAL.Models
{
    /// <summary>
    /// This is the main Alias model that gets sent from the UI when new Aliases are generated.
    /// The controller will first call a generate alias then this will go at to generate the new report.
    /// </summary>
    public class ReportAliasModel
    {

        public string SessionID { get; set; }

        /// <summary>
        /// CarProfileID is a string here, unlike the int CarProfileID on CarModel.
        /// </summary>
        public string CarProfileID { get; set; }

        public string Comments { get; set; }

        public string Title { get; set; }

        /// <summary>
        /// Each entry is one Alias, and Alias describes how its values nest.
        /// </summary>
        public List<Alias> Aliases { get; set; }

    }
}
