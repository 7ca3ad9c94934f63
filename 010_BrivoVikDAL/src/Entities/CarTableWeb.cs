/*
 * Maps one car of a profile in the CarTableWeb table. It holds the car's number, report name and
 * display fields, and has navigations up to its profile and down to its DriverTableWeb rows.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("CarTableWeb")]
    public class CarTableWeb
    {
        public CarTableWeb()
        {
            // Creates the driver set empty, so DriverTableWebs is not null on a newly created
            // instance.
            DriverTableWebs = new HashSet<DriverTableWeb>();
        }

        public int ID { get; set; }
        public int CarProfileID { get; set; }
        /// <summary>
        /// Number and ReportName are the only required strings. A null in either fails validation
        /// and, because they map to non-nullable columns, also fails the insert.
        /// </summary>
        [Required]
        [StringLength(10)]
        public string Number { get; set; }
        [StringLength(100)]
        public string Category { get; set; }
        [StringLength(100)]
        public string Team { get; set; }
        [StringLength(100)]
        public string Manufacturer { get; set; }
        [StringLength(7)]
        public string Color { get; set; }
        [Required]
        [StringLength(100)]
        public string ReportName { get; set; }

        public virtual CarProfileTableWeb CarProfileTableWeb { get; set; }
        public virtual ICollection<DriverTableWeb> DriverTableWebs { get; set; }
    }
}
