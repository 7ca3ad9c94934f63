/*
 * Links sessions to users, one row per SessionID and UserID pair, without navigation properties.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using Microsoft.EntityFrameworkCore;

namespace BrivoVik.DAL.Entities
{
    [Table("SessionUserLinkTable")]
    [PrimaryKey("SessionID", "UserID")]
    public class SessionUserLinkTable
    {
        [StringLength(100)]
        public string SessionID { get; set; }
        [StringLength(100)]
        public string UserID { get; set; }
    }
}
