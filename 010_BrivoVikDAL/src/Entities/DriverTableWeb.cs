/*
 * Maps a driver's display settings (line style, classification and colour) for a car, with a
 * navigation back to its CarTableWeb row. ID is the key by convention.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("DriverTableWeb")]
    public class DriverTableWeb
    {
        public int ID { get; set; }
        public int Car { get; set; }
        [StringLength(20)]
        public string LineStyle { get; set; }
        [StringLength(100)]
        public string Classification { get; set; }
        [StringLength(7)]
        public string Color { get; set; }

        public virtual CarTableWeb CarTableWeb { get; set; }
    }
}
