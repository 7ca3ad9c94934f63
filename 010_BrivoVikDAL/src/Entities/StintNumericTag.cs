/*
 * Stores one numeric value of a given tag type for a stint, linked by StintID and TagTypeID and
 * keyed by its own string ID.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("StintNumericTags")]
    public class StintNumericTag
    {
        [Key]
        [StringLength(36)]
        public string ID { get; set; }

        [StringLength(36)]
        public string StintID { get; set; }

        [StringLength(36)]
        public string TagTypeID { get; set; }

        public double Value { get; set; }
    }
}
