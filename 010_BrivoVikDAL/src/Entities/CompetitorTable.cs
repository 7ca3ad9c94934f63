/*
 * Maps a competitor entry per session, linking it to a category by CategoryID and optionally to a
 * transponder number.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using Microsoft.EntityFrameworkCore;

namespace BrivoVik.DAL.Entities
{
    [Table("CompetitorTable")]
    [PrimaryKey("ID", "SessionID")]
    public class CompetitorTable
    {
        [StringLength(100)]
        public string ID { get; set; }
        [StringLength(100)]
        public string CategoryID { get; set; }
        public int? TransponderNumber { get; set; }
        [StringLength(100)]
        public string CompetitorNumber { get; set; }
        [StringLength(100)]
        public string Team { get; set; }
        [StringLength(100)]
        public string Manufacturer { get; set; }
        [StringLength(100)]
        public string SessionID { get; set; }
    }
}
