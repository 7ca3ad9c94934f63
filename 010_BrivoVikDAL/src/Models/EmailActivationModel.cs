using System.ComponentModel.DataAnnotations;

namespace BrivoVik.DAL.Models
{
    /// <summary>
    /// The is used by the email activation api call from the UI
    /// </summary>
    public class EmailActivationModel
    {
        [Required(ErrorMessage = "User ID is required")]
        public string userId { get; set; }

        /// <summary>
        /// Both values must be present. Required rejects an empty string by default.
        /// </summary>
        [Required(ErrorMessage = "Code is required")]
        public string code { get; set; }
    }
}
