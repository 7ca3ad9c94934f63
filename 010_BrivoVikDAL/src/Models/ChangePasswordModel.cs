/*
 * Validates a password change request: both passwords are required, and the new one must have at
 * least 8 characters.
 */
using System.ComponentModel.DataAnnotations;

namespace BrivoVik.DAL.Models
{
    public class ChangePasswordModel
    {
        [Required(ErrorMessage = "Current password is required")]
        public string currentPassword { get; set; }

        [Required(ErrorMessage = "New password is required")]
        [MinLength(8)]
        public string newPassword { get; set; }
    }
}
