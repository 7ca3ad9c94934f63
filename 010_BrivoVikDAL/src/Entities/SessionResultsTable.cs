/*
 * Stores a car's overall position and class position in a session. The SessionID and CarID key
 * allows one result per car per session.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using Microsoft.EntityFrameworkCore;

namespace BrivoVik.DAL.Entities
{
    [Table("SessionResultsTable")]
    [PrimaryKey("SessionID", "CarID")]
    public class SessionResultsTable
    {
        [StringLength(36)]
        public string SessionID { get; set; }
        [StringLength(20)]
        public string CarID { get; set; }
        public int Position { get; set; }
        public int PositionInClass { get; set; }
    }
}
