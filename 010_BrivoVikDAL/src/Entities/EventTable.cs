/*
 * Maps an event keyed by EventID, with an optional track reference and a name of up to 100
 * characters each.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("EventTable")]
    public class EventTable
    {
        [Key]
        [StringLength(100)]
        public string EventID { get; set; }
        [StringLength(100)]
        public string TrackID { get; set; }
        [StringLength(100)]
        public string EventName { get; set; }
    }
}
