using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    /// <summary>
    /// SessionTime and DayTime are both in seconds, e.g. a message at 13:30:00 has a DayTime of
    /// 48600. MessageString holds at most 1000 characters.
    /// </summary>
    [Table("RaceControlMessagesTable")]
    public class RaceControlMessagesTable
    {
        /// <summary>
        /// Unique identification for storage.
        /// </summary>
        [Key]
        public Guid ID { get; set; }
        
        /// <summary>
        /// Key that links to the a Session.
        /// </summary>
        [StringLength(36)]
        public string SessionID { get; set; }
        
        /// <summary>
        /// The number of seconds since the start of the session.
        /// </summary>
        public double SessionTime { get; set; }
        
        /// <summary>
        /// The number of seconds since midnight.
        /// </summary>
        public double DayTime { get; set; }

        /// <summary>
        /// The complete raw message string as received from the decoder.
        /// </summary>
        [StringLength(1000)]
        public string MessageString { get; set; }
    }
}
