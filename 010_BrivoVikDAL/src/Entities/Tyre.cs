/*
 * Maps the Tyre table: each tyre has its own id, barcode and UII and points to its
 * TyreSpecification.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("Tyre")]
    public class Tyre
    {
        [Key, StringLength(50)]
        public string Id { get; set; }
        
        [StringLength(50)]
        public string TyreSpecificationId { get; set; }
        
        [StringLength(50)]
        public string Barcode { get; set; }
        
        [StringLength(50)]
        public string UII { get; set; }

        /// <summary>
        /// EF Core convention pairs this with TyreSpecificationId as its foreign key; virtual
        /// allows lazy-loading proxies where enabled.
        /// </summary>
        public virtual TyreSpecification TyreSpecification { get; set; }
    }
}
