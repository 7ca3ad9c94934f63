using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Models
{
    /// <summary>
    /// This class is used by the api to create / update a report tracking element.
    /// </summary>
    public class ReportTrackingModel
    {
        /// <summary>
        /// Only ID is required, so CreationID, Title and Data may be absent.
        /// </summary>
        [Required(ErrorMessage = "ID is required")]
        [DataType(DataType.Text)]
        [Display(Name = "ID")]
        public string ID { get; set; }

        [DataType(DataType.Text)]
        [Display(Name = "Creation ID")]
        public string CreationID { get; set; }

        [DataType(DataType.Text)]
        [Display(Name = "Title")]
        public string Title { get; set; }

        /// <summary>
        /// Data has no length cap here, like the Data column in ReportTrackingTableWeb.
        /// </summary>
        [Display(Name = "Data")]
        public string Data { get; set; }
    }
}
