/*
 * Maps drivers to cars per session, storing the drivers' names alongside the key fields.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using Microsoft.EntityFrameworkCore;

namespace BrivoVik.DAL.Entities
{
    [Table("DriverTable")]
    [PrimaryKey("CarID", "DriverID", "SessionID", "Categorisation")]
    public class DriverTable
    {
        [StringLength(100)]
        public string LastName { get; set; }
        [StringLength(100)]
        public string FirstName { get; set; }
        [StringLength(100)]
        public string CarID { get; set; }
        [StringLength(100)]
        public string DriverID { get; set; }
        [StringLength(100)]
        public string SessionID { get; set; }
        [StringLength(20)]
        public string Categorisation { get; set; }
    }
}
