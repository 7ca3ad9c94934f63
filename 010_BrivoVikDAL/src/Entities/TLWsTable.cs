/*
 * Maps the TLWsTable table: each row records one warning of a given type and location for a car on
 * a lap within a session.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("TLWsTable")]
    public class TLWsTable
    {
        /// <summary>
        /// 36 characters fits a GUID in its hyphenated text form.
        /// </summary>
        [Key, StringLength(36)]
        public string ID { get; set; }

        [StringLength(36)]
        public string SessionID { get; set; }

        [StringLength(36)]
        public string CarID { get; set; }

        public int LapNumber { get; set; }

        public double? SessionTime { get; set; }

        public double? DayTime { get; set; }

        [StringLength(36)]
        public string WarningType { get; set; }

        [StringLength(36)]
        public string Location { get; set; }
    }
}
