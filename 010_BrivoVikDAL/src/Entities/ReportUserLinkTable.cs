/*
 * Links reports to users, one row per ReportID and UserID pair, with a navigation to the report.
 */
using Microsoft.EntityFrameworkCore;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("ReportUserLinkTable")]
    [PrimaryKey("ReportID", "UserID")]
    public class ReportUserLinkTable
    {
        [StringLength(100)]
        public string ReportID { get; set; }

        [StringLength(100)]
        public string UserID { get; set; }

        /// <summary>
        /// ReportID matches the key name of ReportInfoTable, and Links on that class is the other
        /// end of this navigation.
        /// </summary>
        public virtual ReportInfoTable Report { get; set; }
    }
}
