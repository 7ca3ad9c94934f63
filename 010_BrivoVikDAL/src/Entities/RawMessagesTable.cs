using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    /// <summary>
    /// MessageString has no fixed maximum length. ID is an int key, so by convention the database
    /// numbers the rows.
    /// </summary>
    [Table("RawMessagesTable")]
    public class RawMessagesTable
    {
        /// <summary>
        /// A locally generated unique ID.
        /// </summary>
        public int ID { get; set; }
        
        /// <summary>
        /// The UTC time the message was received.
        /// </summary>
        public DateTime? ReceiveTime { get; set; }
        
        /// <summary>
        /// The complete message string as it was received.
        /// </summary>
        [Column]
        [MaxLength]
        public string MessageString { get; set; }
        
        /// <summary>
        /// The protocol-generated session ID.
        /// </summary>
        [StringLength(36)]
        public string SessionID { get; set; }

        /// <summary>
        /// SocketId is unbounded text, like MessageString.
        /// </summary>
        public string SocketId { get; set; }
    }
}
