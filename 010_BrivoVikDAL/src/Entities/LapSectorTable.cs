/*
 * Maps one sector's timing, speed and status data for a lap.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using Microsoft.EntityFrameworkCore;

namespace BrivoVik.DAL.Entities
{
    [Table("LapSectorTable")]
    [PrimaryKey("SectorName", "LapID")]
    public class LapSectorTable
    {
        [StringLength(100)]
        public string SectorName { get; set; }
        [StringLength(36)]
        public string LapID { get; set; }
        public double? SectorTime { get; set; }
        public bool? Pit { get; set; }
        public double? SectorSpeed { get; set; }
        public int? TrackStatus { get; set; }
        public double? SectorExitTime { get; set; }
        public int? SectorType { get; set; }
        /// <summary>
        /// TimeOfDay is the only non-nullable measurement; the other values may be left null.
        /// </summary>
        public double TimeOfDay { get; set; }
    }
}
