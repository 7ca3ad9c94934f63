/*
 * Maps category names per session. The composite key lets one category ID appear once in each
 * session.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using Microsoft.EntityFrameworkCore;

namespace BrivoVik.DAL.Entities
{
    [Table("CategoryTable")]
    [PrimaryKey("ID", "SessionID")]
    public class CategoryTable
    {
        [StringLength(100)]
        public string ID { get; set; }
        [StringLength(100)]
        public string CategoryName { get; set; }
        [StringLength(100)]
        public string SessionID { get; set; }
    }
}
