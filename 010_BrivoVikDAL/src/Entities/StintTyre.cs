/*
 * Maps the StintTyre table. Each row belongs to one stint, keyed by StintID, and holds four
 * parallel groups of fields under the prefixes FL, FR, RL and RR, each with a tyre id, type, new
 * flag and age.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("StintTyre")]
    public class StintTyre
    {
        [Key, StringLength(50)]
        public string StintID { get; set; }

        /// <summary>
        /// A plain string with no navigation property, so EF Core links it to no Tyre row; its
        /// 50-character limit matches Tyre.Id.
        /// </summary>
        [StringLength(50)]
        public string FLTyreId { get; set; }
        [StringLength(50)]
        public string FLTyreType { get; set; }
        public bool FLIsNew { get; set; }
        public int FLAge { get; set; }

        [StringLength(50)]
        public string FRTyreId { get; set; }
        [StringLength(50)]
        public string FRTyreType { get; set; }
        public bool FRIsNew { get; set; }
        public int FRAge { get; set; }

        [StringLength(50)]
        public string RLTyreId { get; set; }
        [StringLength(50)]
        public string RLTyreType { get; set; }
        public bool RLIsNew { get; set; }
        public int RLAge { get; set; }

        [StringLength(50)]
        public string RRTyreId { get; set; }
        [StringLength(50)]
        public string RRTyreType { get; set; }
        public bool RRIsNew { get; set; }
        public int RRAge { get; set; }
    }
}
