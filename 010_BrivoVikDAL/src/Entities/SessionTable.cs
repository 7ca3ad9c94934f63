/*
 * Maps a session's name, description, type, event, track and protocol IDs, a user-applied name and
 * its start time.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("SessionTable")]
    public class SessionTable
    {
        /// <summary>
        /// ID is the key by convention; SessionStartTime is the only non-nullable field.
        /// </summary>
        [StringLength(36)]
        public string ID { get; set; }

        [StringLength(100)]
        public string SessionName { get; set; }

        [StringLength(1000)]
        public string SessionDescription { get; set; }

        [StringLength(100)]
        public string EventID { get; set; }

        public int? SessionType { get; set; }

        [StringLength(50)]
        public string SessionProtocolID { get; set; }

        [StringLength(100)]
        public string TrackID { get; set; }

        [StringLength(100)]
        public string UserAppliedSessionName { get; set; }
        public DateTime SessionStartTime { get; set; }
    }
}
