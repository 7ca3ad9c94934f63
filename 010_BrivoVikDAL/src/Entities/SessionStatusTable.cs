/*
 * Keeps one status row per session, keyed by SessionID, with an optional status code and a
 * datetime2 last-update time.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("SessionStatusTable")]
    public class SessionStatusTable
    {
        [Key]
        [StringLength(100)]
        public string SessionID { get; set; }
        public int? SessionStatus { get; set; }

        [Column(TypeName = "datetime2")]
        public DateTime TimeOfLastStatusUpdate { get; set; }
    }
}
