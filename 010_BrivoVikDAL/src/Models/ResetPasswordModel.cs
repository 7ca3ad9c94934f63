/*
 * Validates a password reset: user ID, code and new password are all required, and the password
 * needs at least 8 characters.
 */
using System.ComponentModel.DataAnnotations;

namespace BrivoVik.DAL.Models
{
    public class ResetPasswordModel
    {
        [Required(ErrorMessage = "User ID is required")]
        public string userId { get; set; }

        [Required(ErrorMessage = "Code is required")]
        public string code { get; set; }

        [Required(ErrorMessage = "Password is required")]
        [MinLength(8)]
        public string password { get; set; }
    }
}
