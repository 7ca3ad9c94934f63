/*
 * Maps the TrackSectorTable table of named sectors per track, giving each a length, start offset,
 * start and end timeline names, index and type.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using Microsoft.EntityFrameworkCore;

namespace BrivoVik.DAL.Entities
{
    [Table("TrackSectorTable")]
    [PrimaryKey("SectorName","TrackID")]
    public class TrackSectorTable
    {
        [StringLength(100)]
        public string SectorName { get; set; }

        public double? SectorLength { get; set; }

        public double? SectorStartOffset { get; set; }

        [StringLength(100)]
        public string TrackID { get; set; }

        [StringLength(100)]
        public string SectorStartTimeline { get; set; }

        [StringLength(100)]
        public string SectorEndTimeline { get; set; }

        public int? SectorIndex { get; set; }

        public int? SectorType { get; set; }

        /// <summary>
        /// Non-nullable, so both flags default to false on new entities.
        /// </summary>
        public bool BlockBestOnInLap { get; set; }

        public bool BlockBestOnOutLap { get; set; }
    }
}
