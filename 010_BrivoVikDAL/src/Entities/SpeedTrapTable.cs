/*
 * Stores a speed reading at a named trap for a lap, with track status, crossing time and sector
 * type, one row per trap per lap.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using Microsoft.EntityFrameworkCore;

namespace BrivoVik.DAL.Entities
{
    [Table("SpeedTrapTable")]
    [PrimaryKey("SpeedTrapName", "LapID")]
    public class SpeedTrapTable
    {
        [StringLength(100)]
        public string SpeedTrapName { get; set; }
        [StringLength(36)]
        public string LapID { get; set; }
        public double Speed { get; set; }
        public int TrackStatus { get; set; }
        public double SpeedTrapCrossingTime { get; set; }
        public int SectorType { get; set; }
    }
}
