/*
 * Tracks views of a report, with a view count, first and last view times, a free-form Data string
 * and an IPs string.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("ReportTrackingTableWeb")]
    public class ReportTrackingTableWeb
    {
        /// <summary>
        /// ID is the key by convention; Data and IPs have no length limit.
        /// </summary>
        [StringLength(100)]
        public string ID { get; set; }

        [StringLength(100)]
        public string CreationID { get; set; }

        [StringLength(200)]
        public string Title { get; set; }

        public int Count { get; set; }

        public string Data { get; set; }

        public DateTime FirstViewed { get; set; }

        public DateTime LastViewed { get; set; }

        public string IPs { get; set; }
    }
}
