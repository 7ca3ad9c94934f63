/*
 * Maps a row of database metadata, keyed by the int ID by convention, with optional protocol and
 * version numbers.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("DatabaseInfo")]
    public class DatabaseInfo
    {
        public int ID { get; set; }
        public int? ConnectionProtocol { get; set; }
        public int? DatabaseVersion { get; set; }
    }
}
