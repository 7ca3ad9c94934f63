/*
 * Maps a report's name, status and last status update time, with its user links reached through
 * Links.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("ReportInfoTable")]
    public class ReportInfoTable
    {
        [Key]
        [StringLength(100)]
        public string ReportID { get; set; }
        [Required]
        [StringLength(100)]
        public string ReportName { get; set; }
        public int ReportStatus { get; set; }
        [Column(TypeName = "datetime2")]
        public DateTime TimeOfLastStatusUpdate { get; set; }

        /// <summary>
        /// No constructor creates this list, so it stays null on a new instance until it is
        /// assigned, included in a query or lazily loaded where lazy loading is enabled.
        /// </summary>
        public virtual List<ReportUserLinkTable> Links { get; set; }
    }
}
