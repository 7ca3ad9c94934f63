/*
 * Stores a timed comment on a session, optionally for one car, keyed by a NoteID string with no
 * length limit.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("SessionNotes")]
    public class SessionNote
    {
        [Key]
        public string NoteID { get; set; }

        [StringLength(36)]
        public string SessionID { get; set; }

        [StringLength(20)]
        public string CarID { get; set; }

        public double SessionTime { get; set; }

        [StringLength(1000)]
        public string Comments { get; set; }
    }
}
