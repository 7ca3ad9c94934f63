/*
 * Maps rows of the __MigrationHistory table, each identified by a MigrationId and ContextKey pair,
 * with a required binary Model and a short ProductVersion string.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("__MigrationHistory")]
    public class C__MigrationHistory
    {
        /// <summary>
        /// The two Key attributes with Column Order 0 and 1 make the key composite, with
        /// MigrationId first.
        /// </summary>
        [Key]
        [Column(Order = 0)]
        [StringLength(150)]
        public string MigrationId { get; set; }
        [Key]
        [Column(Order = 1)]
        [StringLength(300)]
        public string ContextKey { get; set; }
        [Required]
        public byte[] Model { get; set; }
        [Required]
        [StringLength(32)]
        public string ProductVersion { get; set; }
    }
}
