/*
 * Summarises a driver's stint in a car and session: start lap, lap counts, average and sanitized
 * lap times, degradation, and start and end times.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("Stint")]
    public class Stint
    {
        [Key]
        [StringLength(36)]
        public string StintID { get; set; }

        /// <summary>
        /// All numeric fields are non-nullable, so every stint row stores each figure.
        /// </summary>
        public int StartingLap { get; set; }
        public int TotalNumberOfLaps { get; set; }
        public int NumberOfGreenLaps { get; set; }
        public double AverageLaptime { get; set; }
        public double SanitizedAverageLaptime { get; set; }
        public double LaptimeDegradation { get; set; }

        [StringLength(100)]
        public string DriverID { get; set; }

        [StringLength(36)]
        public string SessionID { get; set; }

        public int StintNumber { get; set; }

        [StringLength(20)]
        public string CarID { get; set; }

        public double StartTime { get; set; }

        public double EndTime { get; set; }
    }
}
