/*
 * Maps the TrackTable table, one row per track keyed by TrackID, with optional length and corner
 * count.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("TrackTable")]
    public class TrackTable
    {
        /// <summary>
        /// Same 100-character length as TrackID in the loop and sector tables.
        /// </summary>
        [Key]
        [StringLength(100)]
        public string TrackID { get; set; }

        [StringLength(100)]
        public string TrackName { get; set; }

        public double? TrackLength { get; set; }

        [StringLength(100)]
        public string PitStartFinish { get; set; }

        public int? NumberOfCorners { get; set; }
    }
}
