/*
 * Maps the TyreSpecification table that many Tyre rows can reference, holding manufacturer id,
 * type, category and position.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("TyreSpecification")]
    public class TyreSpecification
    {
        [Key, StringLength(50)]
        public string Id { get; set; }
        
        [StringLength(50)]
        public string TyreManufacturerID { get; set; }
        
        [StringLength(50)]
        public string TyreType { get; set; }
        
        [StringLength(50)]
        public string Category { get; set; }
        
        /// <summary>
        /// Non-nullable int, so it defaults to 0 when unset.
        /// </summary>
        public int TyrePosition { get; set; }
    }
}
